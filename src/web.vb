''' <summary>
''' Funciones generales del sitio.
''' </summary>
Public Module web
    ''' <summary>
    ''' Empresa (nombre de la cadena de conexion) cuya base de datos tiene la tabla.
    ''' </summary>
    Public Function f_str_empresaActual(ByVal p_str_tabla As String) As String
        Return ConfigurationManager.AppSettings("empresaActual")
    End Function

    ''' <summary>
    ''' Id del usuario que inicio sesion; 0 si no hay ninguno.
    ''' </summary>
    Public Function f_int_usuarioActual() As Integer
        Return CInt(HttpContext.Current.Session("id_usuario"))
    End Function

    ''' <summary>
    ''' Texto de la licencia de la instalacion, tal como esta en la configuracion.
    ''' </summary>
    Public Function f_str_licencia(ByVal p_bol_valor As Boolean) As String
        Return ConfigurationManager.AppSettings("licencia")
    End Function

    Public Function f_str_textoDesdeArchivoRecurso(ByVal p_str_archivo As String, ByVal p_str_clave As String) As String
        Return CStr(HttpContext.GetGlobalResourceObject(p_str_archivo, p_str_clave))
    End Function
End Module
