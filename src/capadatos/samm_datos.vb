Imports System.Reflection

Namespace Global.capadatos.samm_datos

    ''' <summary>
    ''' Acceso a la base de datos de una empresa: la cadena de conexion del web.config con ese nombre y su proveedor.
    ''' </summary>
    Public Module conexion
        Private Function f_cmd_comando(ByVal p_str_sql As String, ByVal p_str_empresa As String, ByVal p_trn As IDbTransaction, ByVal p_objV_valores() As Object) As IDbCommand
            Dim cmd As IDbCommand
            ' The connection opened in this branch belongs to the command, and s_cerrar disposes
            ' of it once the command has run.
            If p_trn Is Nothing Then
                Dim cfg As ConnectionStringSettings = ConfigurationManager.ConnectionStrings(p_str_empresa)
                Dim cnn As IDbConnection = DbProviderFactories.GetFactory(cfg.ProviderName).CreateConnection()
                cnn.ConnectionString = cfg.ConnectionString
                cnn.Open()
                cmd = cnn.CreateCommand()
            Else
                ' Enlisting the command in p_trn makes it run inside that transaction. The caller
                ' owns this connection, and it stays open.
                cmd = p_trn.Connection.CreateCommand()
                cmd.Transaction = p_trn
            End If
            cmd.CommandText = p_str_sql
            ' For example, the values (7, Nothing) give @p0 = 7 and @p1 = DBNull.Value. An empty
            ' array adds no parameters.
            For int_i As Integer = 0 To p_objV_valores.Length - 1
                Dim prm As IDbDataParameter = cmd.CreateParameter()
                prm.ParameterName = "@p" & int_i
                ' Only Nothing is replaced by DBNull.Value; every other value is passed as it is.
                prm.Value = If(p_objV_valores(int_i), DBNull.Value)
                cmd.Parameters.Add(prm)
            Next
            Return cmd
        End Function

        ''' <summary>
        ''' Checks the command's Transaction because only f_cmd_comando's own connections have none.
        ''' A transaction's connection is left open so the caller can still commit or roll back.
        ''' </summary>
        Private Sub s_cerrar(ByVal p_cmd As IDbCommand)
            If p_cmd.Transaction Is Nothing Then p_cmd.Connection.Dispose()
        End Sub

        ''' <summary>
        ''' Ejecuta una consulta; los valores van como parametros @p0, @p1...
        ''' </summary>
        Public Function f_dtt_consultar(ByVal p_str_sql As String, ByVal p_str_empresa As String, ByVal ParamArray p_objV_valores() As Object) As DataTable
            ' No transaction is passed, so each query opens and closes its own connection.
            Dim cmd As IDbCommand = f_cmd_comando(p_str_sql, p_str_empresa, Nothing, p_objV_valores)
            Try
                Dim dtt As New DataTable
                ' DataTable.Load reads the whole reader, so the rows are already in memory when
                ' the Finally block disposes of the connection.
                dtt.Load(cmd.ExecuteReader())
                Return dtt
            Finally
                ' This also runs when the query fails, so the connection is released and the
                ' exception still reaches the caller.
                s_cerrar(cmd)
            End Try
        End Function

        ''' <summary>
        ''' Ejecuta una instruccion y devuelve el primer valor que produce.
        ''' </summary>
        Public Function f_obj_ejecutar(ByVal p_str_sql As String, ByVal p_str_empresa As String, ByVal p_trn As IDbTransaction, ByVal ParamArray p_objV_valores() As Object) As Object
            ' With p_trn Nothing it opens and closes its own connection, like f_dtt_consultar.
            ' Otherwise it runs on the caller's transaction.
            Dim cmd As IDbCommand = f_cmd_comando(p_str_sql, p_str_empresa, p_trn, p_objV_valores)
            Try
                ' ExecuteScalar gives the first column of the first row, or Nothing when the
                ' statement returns no rows, as an update does.
                Return cmd.ExecuteScalar()
            Finally
                s_cerrar(cmd)
            End Try
        End Function
    End Module

    ''' <summary>
    ''' Registro de una tabla: cada campo a_tipo_columna guarda la columna del mismo nombre (un punto en la columna es _ en el campo).
    ''' </summary>
    Public MustInherit Class registro
        ''' <summary>
        ''' Every statement writes the table name between brackets, so a name with a dot, such as
        ''' doc_documento.ot, is read as one name.
        ''' </summary>
        Private m_str_tabla As String
        ''' <summary>
        ''' These are the columns of the load query. They are kept even when no row matched, because
        ''' f_str_guardar writes exactly these columns.
        ''' </summary>
        Private m_dtcV_columnas As DataColumnCollection
        ''' <summary>
        ''' Filled from the id column, because f_fld_campo turns a_int_id into id.
        ''' </summary>
        Public a_int_id As Integer

        ''' <summary>
        ''' Loads the row with that id into the public fields. With no matching row, for example id
        ''' 0, the fields keep their defaults but the column list is still known, which is what an
        ''' insert needs.
        ''' </summary>
        Protected Sub New(ByVal p_str_tabla As String, ByVal p_int_id As Integer)
            m_str_tabla = p_str_tabla
            Dim dtt As DataTable = f_dtt_consultar("select * from [" & m_str_tabla & "] where id=@p0", samm_web.web.f_str_empresaActual(m_str_tabla), p_int_id)
            m_dtcV_columnas = dtt.Columns
            If dtt.Rows.Count = 0 Then Exit Sub
            For Each dtc As DataColumn In dtt.Columns
                Dim fld As FieldInfo = f_fld_campo(dtc.ColumnName)
                ' A DBNull value leaves the field at its default. Convert.ChangeType converts the
                ' stored value to the field's type, for example an integer 1 into a Boolean field
                ' as True.
                If fld IsNot Nothing AndAlso Not IsDBNull(dtt.Rows(0)(dtc)) Then fld.SetValue(Me, Convert.ChangeType(dtt.Rows(0)(dtc), fld.FieldType))
            Next
        End Sub

        ''' <summary>
        ''' Finds the public field for a column by cutting the field name after the first underscore
        ''' found from index 2. "a_int_id_centroCosto" gives "id_centroCosto", and the column
        ''' "id_documento.ot" becomes "id_documento_ot" before the case-insensitive comparison.
        ''' GetFields() returns only public fields, so the m_ fields never match. Nothing means the
        ''' column is skipped.
        ''' </summary>
        Private Function f_fld_campo(ByVal p_str_columna As String) As FieldInfo
            For Each fld As FieldInfo In Me.GetType().GetFields()
                If fld.Name.Substring(fld.Name.IndexOf("_", 2) + 1).Equals(p_str_columna.Replace(".", "_"), StringComparison.OrdinalIgnoreCase) Then Return fld
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Guarda los campos en una instruccion "update" (p_bol_insertar False) o "insert": devuelve "" o el texto del error.
        ''' </summary>
        Protected Function f_str_guardar(ByVal p_bol_insertar As Boolean, ByVal p_str_empresa As String, ByVal p_trn As IDbTransaction) As String
            ' Errors are caught and returned as their message text, so callers must check for a
            ' result other than "".
            Try
                Dim strV_columnas As New List(Of String)
                Dim objV_valores As New List(Of Object)
                For Each dtc As DataColumn In m_dtcV_columnas
                    Dim fld As FieldInfo = f_fld_campo(dtc.ColumnName)
                    ' The id is left out of the columns. An insert lets the database assign it,
                    ' and an update uses it only in the where clause.
                    If fld IsNot Nothing AndAlso fld.Name <> "a_int_id" Then
                        strV_columnas.Add("[" & dtc.ColumnName & "]")
                        objV_valores.Add(fld.GetValue(Me))
                    End If
                Next
                If p_bol_insertar Then
                    ' Numbers the parameters by column position; for example, two columns give
                    ' "@p0,@p1".
                    Dim str_parametros As String = String.Join(",", strV_columnas.Select(Function(c, i) "@p" & i))
                    ' The trailing select last_insert_rowid() makes the scalar result the new
                    ' row's id, which is stored in a_int_id.
                    a_int_id = f_obj_ejecutar("insert into [" & m_str_tabla & "] (" & String.Join(",", strV_columnas) & ") values (" & str_parametros & "); select last_insert_rowid()", p_str_empresa, p_trn, objV_valores.ToArray())
                Else
                    ' The id goes last, so its parameter number equals the column count. Three
                    ' columns give [a]=@p0,[b]=@p1,[c]=@p2 where id=@p3.
                    objV_valores.Add(a_int_id)
                    f_obj_ejecutar("update [" & m_str_tabla & "] set " & String.Join(",", strV_columnas.Select(Function(c, i) c & "=@p" & i)) & " where id=@p" & strV_columnas.Count, p_str_empresa, p_trn, objV_valores.ToArray())
                End If
                Return ""
            Catch ex As Exception
                Return ex.Message
            End Try
        End Function

        ''' <summary>
        ''' Updates the loaded row on the company given by f_str_empresaActual for this table, and
        ''' returns "" or the error text.
        ''' </summary>
        Public Function f_strActualizar(ByVal p_trn As IDbTransaction) As String
            Return f_str_guardar(False, samm_web.web.f_str_empresaActual(m_str_tabla), p_trn)
        End Function

        ''' <summary>
        ''' Filas de una tabla o vista: el filtro, el orden y las columnas son SQL de quien llama.
        ''' </summary>
        Protected Shared Function f_dtt_listar(ByVal p_str_tabla As String, ByVal p_str_filtro As String, ByVal p_str_orden As String, ByVal p_str_columnas As String, ByVal p_str_empresa As String) As DataTable
            ' The columns, filter and order are pasted in as given. An empty filter or order
            ' leaves out its clause, and p_str_columnas must name at least one column, for example
            ' "*".
            Dim str_sql As String = "select " & p_str_columnas & " from [" & p_str_tabla & "]"
            If p_str_filtro <> "" Then str_sql &= " where " & p_str_filtro
            If p_str_orden <> "" Then str_sql &= " order by " & p_str_orden
            Return f_dtt_consultar(str_sql, p_str_empresa)
        End Function
    End Class

    Public Class doc_documento
        Inherits registro
        ''' <summary>
        ''' Each field fills the column named by the part after its second underscore, for example
        ''' a_int_id_tercero_cliente from id_tercero_cliente.
        ''' </summary>
        Public a_str_documento, a_str_prefijo As String
        Public a_int_documento_numero, a_int_id_tipodocumento, a_int_id_subtipoDocumento, a_int_id_estadoTipoDocumento, a_int_id_motivoestado, a_int_id_tercero_cliente As Integer

        Public Sub New(ByVal p_int_id As Integer, ByVal p_int_usuario As Integer)
            MyBase.New("doc_documento", p_int_id)
        End Sub
    End Class

    Public Class doc_documento_ot
        Inherits registro
        Public a_dbl_porcentajeCliente, a_dbl_porcentajeDistribuidor, a_dbl_porcentajeFabricante As Double
        Public a_bol_distribuyeCentros As Boolean

        Public Sub New(ByVal p_int_id As Integer, ByVal p_int_usuario As Integer)
            ' The table name contains a dot; the brackets in registro keep it a single name.
            MyBase.New("doc_documento.ot", p_int_id)
        End Sub
    End Class

    Public Class doc_documento_ot_centroCosto
        Inherits registro
        Public a_int_id_documento_ot, a_int_id_centroCosto As Integer
        Public a_str_documento_ot_centroCosto As String
        Public a_dbl_porcentaje As Double
        Public a_bol_active As Boolean

        ''' <summary>
        ''' Id 0 loads no row, which gives an empty record whose column list can still be inserted
        ''' through f_strInsertar.
        ''' </summary>
        Public Sub New(ByVal p_int_usuario As Integer)
            Me.New(0, p_int_usuario)
        End Sub

        Public Sub New(ByVal p_int_id As Integer, ByVal p_int_usuario As Integer)
            MyBase.New("doc_documento.ot_centroCosto", p_int_id)
        End Sub

        Public Function f_strInsertar(ByVal p_str_licencia As String, ByVal p_str_empresa As String, ByVal p_trn As IDbTransaction) As String
            ' Marks the new row active before saving. On success, a_int_id holds the id the
            ' database assigned.
            a_bol_active = True
            Return f_str_guardar(True, p_str_empresa, p_trn)
        End Function

        Public Function f_strActivar(ByVal p_trn As IDbTransaction) As String
            ' Writes only the current a_bol_active of this record's row.
            Return f_strActivarXID(a_int_id, a_bol_active, 0, p_trn)
        End Function

        Public Shared Function f_strActivarXID(ByVal p_int_id As Integer, ByVal p_bol_activo As Boolean, ByVal p_int_usuario As Integer, ByVal p_trn As IDbTransaction) As String
            Try
                ' Only the active column changes. An id that matches no row raises no error, so
                ' the method still returns "".
                f_obj_ejecutar("update [doc_documento.ot_centroCosto] set active=@p0 where id=@p1", samm_web.web.f_str_empresaActual("doc_documento.ot_centroCosto"), p_trn, p_bol_activo, p_int_id)
                Return ""
            Catch ex As Exception
                Return ex.Message
            End Try
        End Function

        ''' <summary>
        ''' Lista de la vista que une cada centro de costo de la OT con su centro (doc_centroCosto_centroCosto).
        ''' </summary>
        Public Shared Function f_dttdoc_documento_ot_centroCostos(ByVal p_str_filtro As String, ByVal p_str_orden As String, ByVal p_str_columnas As String, ByVal p_str_empresa As String) As DataTable
            ' Reads from the view rather than the table, with the caller's columns, filter and
            ' order.
            Return f_dtt_listar("vw_doc_documento.ot_centroCosto", p_str_filtro, p_str_orden, p_str_columnas, p_str_empresa)
        End Function
    End Class

    Public Class doc_centroCosto
        Inherits registro
        Public a_str_centroCosto As String

        Public Sub New(ByVal p_int_id As Integer, ByVal p_int_usuario As Integer)
            MyBase.New("doc_centroCosto", p_int_id)
        End Sub
    End Class

    Public Class ter_tercero
        Inherits registro
        Public a_str_tercero As String

        Public Sub New(ByVal p_int_id As Integer, ByVal p_int_usuario As Integer)
            MyBase.New("ter_tercero", p_int_id)
        End Sub
    End Class

    Public Class doc_motivoestado
        Inherits registro
        Public a_str_motivoestado As String

        Public Sub New(ByVal p_int_id As Integer, ByVal p_int_usuario As Integer)
            MyBase.New("doc_motivoestado", p_int_id)
        End Sub
    End Class

    Public Class doc_estadoTipoDocumento
        Inherits registro
        Public a_str_estadoTipoDocumento, a_str_color As String

        Public Sub New(ByVal p_int_id As Integer, ByVal p_int_usuario As Integer)
            MyBase.New("doc_estadoTipoDocumento", p_int_id)
        End Sub
    End Class

    Public Class doc_itemDocumento
        Inherits registro
        Public a_int_id_catalogo As Integer
        ''' <summary>
        ''' Read and written by column name, like every registro; for example, a_dbl_totalPlaneado
        ''' maps to totalPlaneado.
        ''' </summary>
        Public a_dbl_porcentajeCliente, a_dbl_porcentajeDistribuidor, a_dbl_porcentajeFabricante, a_dbl_totalPlaneado As Double

        Public Sub New(ByVal p_int_id As Integer, ByVal p_int_usuario As Integer)
            MyBase.New("doc_itemDocumento", p_int_id)
        End Sub

        Public Shared Function f_dttdoc_itemDocumentos(ByVal p_str_filtro As String, ByVal p_str_orden As String, ByVal p_str_columnas As String, ByVal p_str_empresa As String) As DataTable
            ' The table is listed directly, with the caller's SQL pieces.
            Return f_dtt_listar("doc_itemDocumento", p_str_filtro, p_str_orden, p_str_columnas, p_str_empresa)
        End Function
    End Class
End Namespace
