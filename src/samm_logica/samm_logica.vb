Imports capadatos.samm_datos

Namespace Global.samm_logica

    Public Enum enu_config
        idGuardarItemsEnFlujosDocumentos
    End Enum

    ''' <summary>
    ''' Total de los items con que trabaja un estado del documento: ejecutado (O_EJE, Y_EJE) o planeado (O_PLA, Y_PLA); NINGUNO, el estado no permite guardar.
    ''' </summary>
    Public Enum enu_replicarItems
        NINGUNO = 0
        O_EJE = 1
        Y_EJE = 2
        O_PLA = 3
        Y_PLA = 4
    End Enum

    ''' <summary>
    ''' Tipos de documento: el nombre da la pagina doc_documento_nombre.aspx.
    ''' </summary>
    Public Enum enu_tipoDocumento
        ot = 1
    End Enum

    Public Class Aplicacion
        Public Shared Function f_str_version() As String
            Return GetType(Aplicacion).Assembly.GetName().Version.ToString()
        End Function

        ''' <summary>
        ''' Valor de un parametro general (gen_config) de un modulo; "" si no esta.
        ''' </summary>
        Public Shared Function f_str_parametroGeneral(ByVal p_str_parametro As String, ByVal p_str_modulo As String, ByVal p_str_empresa As String) As String
            Dim dtt As DataTable = f_dtt_consultar("select valor from gen_config where parametro=@p0 and modulo=@p1", p_str_empresa, p_str_parametro, p_str_modulo)
            Return If(dtt.Rows.Count > 0, CStr(dtt.Rows(0)(0)), "")
        End Function
    End Class

    Public Class Catalogo
        Public Shared Function f_bol_esActividad(ByVal p_int_idCatalogo As Integer) As Boolean
            Return f_dtt_consultar("select id from cat_catalogo where id=@p0 and actividad=1", samm_web.web.f_str_empresaActual("cat_catalogo"), p_int_idCatalogo).Rows.Count > 0
        End Function
    End Class

    ''' <summary>
    ''' Reglas del flujo de documentos (doc_flujodocumento) para el subtipo y el estado del documento, en el flujo que da el parametro.
    ''' </summary>
    Public Class Documento
        Public Shared Function f_int_validaReplicarItemsEnFlujoDocumento(ByVal p_int_idSubtipo As Integer, ByVal p_int_idEstado As Integer, ByVal p_str_parametro As String, ByVal p_str_empresa As String) As enu_replicarItems
            Return f_enu_regla("replicarItems", p_int_idSubtipo, p_int_idEstado, p_str_parametro, p_str_empresa)
        End Function

        Public Shared Function f_int_validaReplicarItemsActividadesEnFlujoDocumento(ByVal p_int_idSubtipo As Integer, ByVal p_int_idEstado As Integer, ByVal p_str_parametro As String, ByVal p_str_empresa As String) As enu_replicarItems
            Return f_enu_regla("replicarItemsActividades", p_int_idSubtipo, p_int_idEstado, p_str_parametro, p_str_empresa)
        End Function

        Private Shared Function f_enu_regla(ByVal p_str_columna As String, ByVal p_int_idSubtipo As Integer, ByVal p_int_idEstado As Integer, ByVal p_str_parametro As String, ByVal p_str_empresa As String) As enu_replicarItems
            Dim dtt As DataTable = f_dtt_consultar("select " & p_str_columna & " from doc_flujodocumento where id_subtipoDocumento=@p0 and id_estadoTipoDocumento=@p1 and id_flujo=@p2", p_str_empresa, p_int_idSubtipo, p_int_idEstado, p_str_parametro)
            Return If(dtt.Rows.Count > 0, CType(dtt.Rows(0)(0), enu_replicarItems), enu_replicarItems.NINGUNO)
        End Function
    End Class

    Public Class Miscelanea
        ''' <summary>
        ''' n espacios que no se parten (HTML).
        ''' </summary>
        Public Shared Function f_str_espacios(ByVal p_int_cantidad As Integer) As String
            Return Replace(Space(p_int_cantidad), " ", "&nbsp;")
        End Function

        ''' <summary>
        ''' Los valores de una columna, unidos con el separador.
        ''' </summary>
        Public Shared Function f_str_campoToComas(ByVal p_dtt As DataTable, ByVal p_str_campo As String, ByVal p_str_separador As String) As String
            Return String.Join(p_str_separador, p_dtt.Rows.Cast(Of DataRow).Select(Function(dr) dr(p_str_campo).ToString()))
        End Function

        ''' <summary>
        ''' El HTML que produce un control.
        ''' </summary>
        Public Shared Function f_str_controlToHtmlPlano(ByVal p_ctl As Control, ByVal p_bol_codificar As Boolean) As String
            Dim sw As New IO.StringWriter
            p_ctl.RenderControl(New HtmlTextWriter(sw))
            Return If(p_bol_codificar, HttpUtility.HtmlEncode(sw.ToString()), sw.ToString())
        End Function
    End Class
End Namespace
