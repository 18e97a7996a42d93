Imports capadatos.samm_datos

Namespace Global.samm_controles

    ''' <summary>
    ''' Ventana emergente de la pagina: la pagina la coloca y la entrega a su pagina base.
    ''' </summary>
    Public Class controles_general_popup
        Inherits WebControl
    End Class

    ''' <summary>
    ''' Pestanas de enlaces a las paginas hermanas: a_str_parametrosLink es "nombre,consulta|nombre,consulta|" y cada una enlaza a doc_nombre.aspx?consulta.
    ''' </summary>
    Public Class controles_generales_tabs
        Inherits WebControl

        Public Property a_str_parametrosLink As String
        Public Property a_str_tabActivo As String

        Public Sub s_enlazar()
            Controls.Clear()
            For Each str_tab As String In a_str_parametrosLink.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim strV_tab() As String = str_tab.Split(","c)
                Controls.Add(New HyperLink With {.Text = strV_tab(0), .NavigateUrl = "doc_" & strV_tab(0) & ".aspx?" & strV_tab(1), .CssClass = "tab"})
                Controls.Add(New LiteralControl(" | "))
            Next
        End Sub

        Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
            MyBase.RenderContents(writer)
            writer.Write("<span class='tab_activo'>" & HttpUtility.HtmlEncode(a_str_tabActivo) & "</span>")
        End Sub
    End Class

    ''' <summary>
    ''' Panel con la informacion del registro (a_str_tabla, a_int_id) que muestra la pagina.
    ''' </summary>
    Public Class controles_general_informacion
        Inherits WebControl

        Public Property a_int_id As Integer
        Public Property a_str_tabla As String
        Public Property a_str_textoHtml As String
            Get
                Return ViewState("a_str_textoHtml")
            End Get
            Set(ByVal value As String)
                ViewState("a_str_textoHtml") = value
            End Set
        End Property

        ''' <summary>
        ''' El panel se muestra solo cuando tiene un registro elegido.
        ''' </summary>
        Public Sub s_eligeTabla()
            Visible = a_int_id > 0 AndAlso a_str_tabla <> ""
        End Sub

        Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
            writer.Write(a_str_textoHtml)
        End Sub
    End Class

    ''' <summary>
    ''' Busqueda de un registro activo de la tabla a_str_tabla (columnas id y la del nombre de la tabla sin su prefijo).
    ''' </summary>
    Public Class controles_busquedaAvanzada
        Inherits CompositeControl

        Public Event seleccionar(ByVal sender As Object, ByVal e As EventArgs)
        Private WithEvents drp_resultados As New DropDownList With {.ID = "drp_resultados", .AutoPostBack = True}

        Public Property a_str_tabla As String
        Public Property a_str_filtros As String

        Public ReadOnly Property ValorSeleccionado As Integer
            Get
                Return CInt(drp_resultados.SelectedValue)
            End Get
        End Property

        Public WriteOnly Property a_bol_deshabilitar As Boolean
            Set(ByVal value As Boolean)
                drp_resultados.Enabled = Not value
            End Set
        End Property

        Protected Overrides Sub CreateChildControls()
            Controls.Add(drp_resultados)
        End Sub

        Public Sub s_enlazar()
            EnsureChildControls()
            Dim str_nombre As String = "[" & a_str_tabla.Substring(a_str_tabla.IndexOf("_") + 1) & "]"
            Dim str_sql As String = "select id, " & str_nombre & " as nombre from [" & a_str_tabla & "] where active=1"
            If a_str_filtros <> "" Then str_sql &= " and (" & a_str_filtros & ")"
            drp_resultados.DataSource = f_dtt_consultar(str_sql & " order by " & str_nombre, samm_web.web.f_str_empresaActual(a_str_tabla))
            drp_resultados.DataTextField = "nombre"
            drp_resultados.DataValueField = "id"
            drp_resultados.DataBind()
            drp_resultados.Items.Insert(0, New ListItem("", ""))
        End Sub

        Public Sub s_limpiar()
            drp_resultados.ClearSelection()
        End Sub

        Private Sub drp_resultados_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles drp_resultados.SelectedIndexChanged
            If drp_resultados.SelectedValue <> "" Then RaiseEvent seleccionar(Me, e)
        End Sub
    End Class
End Namespace

Namespace Global.controles
    ''' <summary>
    ''' Boton de imagen del sitio.
    ''' </summary>
    Public Class BotonImagen
        Inherits ImageButton
    End Class
End Namespace
