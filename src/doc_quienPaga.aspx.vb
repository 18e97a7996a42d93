Imports capadatos.samm_datos
Imports samm_web.web
Imports samm_logica
Imports samm_logica.Miscelanea
Imports samm_controles
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Globalization
Imports System
Imports System.Data
Imports System.Web
Imports controles


Partial Class forms_doc_quienPaga
    Inherits samm_web.FormularioASPX
    Implements System.Web.SessionState.IRequiresSessionState
    ''' <summary>
    ''' View over the item rows read from doc_itemDocumento for the current document. The tree and
    ''' total builders keep reassigning its RowFilter by parent id, so any loop over it works on a
    ''' ToTable copy. s_cargarItemsXItems and s_cargarItemsTotal replace it on every load.
    ''' </summary>
    Private m_dtv_items As DataView
    ''' <summary>
    ''' Flat table bound to grd_porcentaje, holding either one row per item in depth-first order or
    ''' a single "Totales" row. s_actualizarHijos also reads it to find children through the
    ''' itemPadre column. Page instances are rebuilt on every request, so a loader must fill it
    ''' during the same request before it is read.
    ''' </summary>
    Private m_dtt_items As DataTable
    ''' <summary>
    ''' Either "Ejecutado" or "Planeado". It is appended to "total" to choose the totalEjecutado or
    ''' totalPlaneado column for items that are not activities. s_establecerReglasFlujoDocumento
    ''' sets it on every load.
    ''' </summary>
    Private m_str_reglaFlujoDoc As String
    ''' <summary>
    ''' Same suffix as the field above, but used for items whose catalog entry is an activity
    ''' according to Catalogo.f_bol_esActividad.
    ''' </summary>
    Private m_str_reglaFlujoDocActividades As String
    ''' <summary>
    ''' Ids of items already written during the current save. s_actualizarHijos adds each parent and
    ''' descendant it cascades to, and s_guardarItemXItem then skips those rows so a child keeps the
    ''' values copied from its checked parent. s_guardarPorcentajes creates it fresh before each
    ''' save.
    ''' </summary>
    Private m_intV_idItemsActualizados As ArrayList


    ''' <summary>
    ''' Loaded lazily by f_tbl_Informacion. f_lbl_numeroDoc reads prefix, number and type from it,
    ''' so it must be loaded before that call.
    ''' </summary>
    Private m_obj_documento As doc_documento

#Region "Propiedades"
    ''' <summary>
    ''' Kept in ViewState so it survives postbacks. When nothing has been stored yet, CInt of the
    ''' missing entry yields 0.
    ''' </summary>
    Private Property a_int_idItem() As Integer
        Get
            Return CInt(ViewState("a_int_idItem"))
        End Get
        Set(ByVal Value As Integer)
            ViewState("a_int_idItem") = Value
        End Set
    End Property

    ''' <summary>
    ''' Id of the document being edited, taken from the "d" query value by s_parametroURL and kept
    ''' in ViewState. A value of 0 means no document, and s_cargarPagina then skips loading cost
    ''' centers, the info panel and the grid.
    ''' </summary>
    Private Property a_int_idDocumento() As Integer
        Get
            Return CInt(ViewState("a_int_idDocumento"))
        End Get
        Set(ByVal Value As Integer)
            ViewState("a_int_idDocumento") = Value
        End Set
    End Property
#End Region

    'Metodos que se ejecutan en cada eventos de la pagina 
    Protected Sub Page_Init1(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        ' The tree script is registered only on the first request. The application version is
        ' appended as a query string, so a new version produces a different script URL.
        If Not IsPostBack Then
            'Registrar el js del arbol
            ScriptManager.RegisterClientScriptInclude(Page, GetType(Page), "arbol", "../../js/interfaz/arbol.js?" & Aplicacion.f_str_version())
        End If
        ' Hands this page's popup control to the base form on every request, because the base
        ' class field is not kept between requests.
        MyBase.popup = Me.popupInterno
    End Sub

    ''' <summary>
    ''' Order matters here. The flow rules must be set first because both item loaders build column
    ''' names from them, and the same step can disable the save buttons. The first-request setup
    ''' comes next, and the tabs are rebuilt on every request.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' On the first request the ViewState id is still 0 at this point. The rule method
        ' therefore reads the "d" query value itself.
        s_establecerReglasFlujoDocumento(a_int_idDocumento)
        If Not (Page.IsPostBack) Then
            ' Label and header texts are set only once. ViewState carries them through later
            ' postbacks.
            s_inicializarControlesquienPaga()
            s_cargarPagina()
        End If
        ' The tab links depend on the document id and are bound again on every request.
        s_crearTabs()


    End Sub


    ''' <summary>
    ''' Adds or reactivates the chosen cost center and clears the search box. The full reload then
    ''' rebinds the grid and narrows the search so that centers already attached are no longer
    ''' offered.
    ''' </summary>
    Protected Sub bus_centroCosto_seleccionar(ByVal sender As Object, ByVal e As System.EventArgs) Handles bus_centroCosto.seleccionar
        s_agregarCentroCosto(bus_centroCosto.ValorSeleccionado)
        bus_centroCosto.s_limpiar()
        s_cargarPagina()
    End Sub

    ''' <summary>
    ''' Attaches the client-side key filter to each percentage box. It passes the current culture's
    ''' decimal separator so the script accepts the same separator that CDec will later parse on the
    ''' server.
    ''' </summary>
    Protected Sub grd_centroCosto_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles grd_centroCosto.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            Dim txt_porcentaje As TextBox = CType(e.Row.FindControl("txt_porcentaje"), TextBox)
            txt_porcentaje.Attributes("onkeypress") = "javascript:return pulsaNumero(event,this.id,false,false,'" & CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator & "');"
        End If
    End Sub

    ''' <summary>
    ''' Wires the client-side behavior of each item row. Every call uses FindControl on this row, so
    ''' the ClientIDs passed to the scripts belong to the same row and do not collide across rows.
    ''' </summary>
    Protected Sub grd_porcentaje_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles grd_porcentaje.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            ' The key filter goes on all six editable amount boxes: the three percentage boxes and
            ' the three value boxes.
            Dim txt_box As TextBox = CType(e.Row.FindControl("txt_proveedor"), TextBox)
            txt_box.Attributes("onkeypress") = "javascript:return pulsaNumero(event,this.id,false,false,'" & CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator & "');"
            txt_box = CType(e.Row.FindControl("txt_otro"), TextBox)
            txt_box.Attributes("onkeypress") = "javascript:return pulsaNumero(event,this.id,false,false,'" & CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator & "');"
            txt_box = CType(e.Row.FindControl("txt_cliente"), TextBox)
            txt_box.Attributes("onkeypress") = "javascript:return pulsaNumero(event,this.id,false,false,'" & CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator & "');"


            txt_box = CType(e.Row.FindControl("txt_clienteValor"), TextBox)
            txt_box.Attributes("onkeypress") = "javascript:return pulsaNumero(event,this.id,false,false,'" & CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator & "');"
            txt_box = CType(e.Row.FindControl("txt_proveedorValor"), TextBox)
            txt_box.Attributes("onkeypress") = "javascript:return pulsaNumero(event,this.id,false,false,'" & CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator & "');"
            txt_box = CType(e.Row.FindControl("txt_otroValor"), TextBox)
            txt_box.Attributes("onkeypress") = "javascript:return pulsaNumero(event,this.id,false,false,'" & CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator & "');"

            ' Editing any value box recalculates the row difference in '$' mode from the three
            ' value boxes and txt_total. The three percentage boxes do the same below in '%' mode.
            txt_box = CType(e.Row.FindControl("txt_proveedorValor"), TextBox)
            txt_box.Attributes("onchange") = "javascript:CalcularDifQuienPaga('" & e.Row.FindControl("txt_clienteValor").ClientID & "','" _
                                        & e.Row.FindControl("txt_proveedorValor").ClientID & "','" & e.Row.FindControl("txt_otroValor").ClientID & "','" _
                                        & e.Row.FindControl("lbl_diferencia").ClientID & "','$', '" & e.Row.FindControl("txt_total").ClientID & "');"

            txt_box = CType(e.Row.FindControl("txt_otroValor"), TextBox)
            txt_box.Attributes("onchange") = "javascript:CalcularDifQuienPaga('" & e.Row.FindControl("txt_clienteValor").ClientID & "','" _
                                        & e.Row.FindControl("txt_proveedorValor").ClientID & "','" & e.Row.FindControl("txt_otroValor").ClientID & "','" _
                                        & e.Row.FindControl("lbl_diferencia").ClientID & "','$', '" & e.Row.FindControl("txt_total").ClientID & "');"

            txt_box = CType(e.Row.FindControl("txt_clienteValor"), TextBox)
            txt_box.Attributes("onchange") = "javascript:CalcularDifQuienPaga('" & e.Row.FindControl("txt_clienteValor").ClientID & "','" _
                                       & e.Row.FindControl("txt_proveedorValor").ClientID & "','" & e.Row.FindControl("txt_otroValor").ClientID & "','" _
                                       & e.Row.FindControl("lbl_diferencia").ClientID & "','$', '" & e.Row.FindControl("txt_total").ClientID & "');"

            ' Percentage boxes pass the percentage control ids with the '%' flag, so the same
            ' script function handles both modes depending on which ids and flag it receives.
            txt_box = CType(e.Row.FindControl("txt_cliente"), TextBox)
            txt_box.Attributes("onchange") = "javascript:CalcularDifQuienPaga('" & e.Row.FindControl("txt_cliente").ClientID & "','" _
                                       & e.Row.FindControl("txt_proveedor").ClientID & "','" & e.Row.FindControl("txt_otro").ClientID & "','" _
                                       & e.Row.FindControl("lbl_diferencia").ClientID & "','%', '" & e.Row.FindControl("txt_total").ClientID & "');"
            txt_box = CType(e.Row.FindControl("txt_proveedor"), TextBox)
            txt_box.Attributes("onchange") = "javascript:CalcularDifQuienPaga('" & e.Row.FindControl("txt_cliente").ClientID & "','" _
                                       & e.Row.FindControl("txt_proveedor").ClientID & "','" & e.Row.FindControl("txt_otro").ClientID & "','" _
                                       & e.Row.FindControl("lbl_diferencia").ClientID & "','%', '" & e.Row.FindControl("txt_total").ClientID & "');"
            txt_box = CType(e.Row.FindControl("txt_otro"), TextBox)
            txt_box.Attributes("onchange") = "javascript:CalcularDifQuienPaga('" & e.Row.FindControl("txt_cliente").ClientID & "','" _
                                       & e.Row.FindControl("txt_proveedor").ClientID & "','" & e.Row.FindControl("txt_otro").ClientID & "','" _
                                       & e.Row.FindControl("lbl_diferencia").ClientID & "','%', '" & e.Row.FindControl("txt_total").ClientID & "');"
            ' Each minimum-wage box calls SalarioMinimo with the page-level txt_salariominimo id,
            ' which holds the configured wage, and a party code. The codes are 'cli', 'pro' and
            ' 'otr', so the script knows which value box to fill.
            txt_box = CType(e.Row.FindControl("txt_clienteSalariominimo"), TextBox)
            txt_box.Attributes("onchange") = "javascript:SalarioMinimo('" & e.Row.FindControl("txt_clienteValor").ClientID & "','" _
                                      & e.Row.FindControl("txt_proveedorValor").ClientID & "','" & e.Row.FindControl("txt_otroValor").ClientID & "','" _
                                      & e.Row.FindControl("lbl_diferencia").ClientID & "','$', '" & e.Row.FindControl("txt_total").ClientID & "','" & txt_salariominimo.ClientID & "','" & e.Row.FindControl("txt_clienteSalariominimo").ClientID & "','cli');"
            txt_box = CType(e.Row.FindControl("txt_proveedorSalariominimo"), TextBox)
            txt_box.Attributes("onchange") = "javascript:SalarioMinimo('" & e.Row.FindControl("txt_clienteValor").ClientID & "','" _
                                      & e.Row.FindControl("txt_proveedorValor").ClientID & "','" & e.Row.FindControl("txt_otroValor").ClientID & "','" _
                                      & e.Row.FindControl("lbl_diferencia").ClientID & "','$', '" & e.Row.FindControl("txt_total").ClientID & "','" & txt_salariominimo.ClientID & "','" & e.Row.FindControl("txt_proveedorSalariominimo").ClientID & "','pro');"
            txt_box = CType(e.Row.FindControl("txt_otroSalariominimo"), TextBox)
            txt_box.Attributes("onchange") = "javascript:SalarioMinimo('" & e.Row.FindControl("txt_clienteValor").ClientID & "','" _
                                     & e.Row.FindControl("txt_proveedorValor").ClientID & "','" & e.Row.FindControl("txt_otroValor").ClientID & "','" _
                                     & e.Row.FindControl("lbl_diferencia").ClientID & "','$', '" & e.Row.FindControl("txt_total").ClientID & "','" & txt_salariominimo.ClientID & "','" & e.Row.FindControl("txt_otroSalariominimo").ClientID & "','otr');"
        End If
    End Sub

    ''' <summary>
    ''' CommandArgument must hold the id of the document-to-cost-center link row, not the cost
    ''' center id. CInt throws if it is not numeric.
    ''' </summary>
    Protected Sub bti_eliminarCentroCosto_Click(ByVal sender As Object, ByVal e As ImageClickEventArgs)
        Dim bti As BotonImagen = CType(sender, BotonImagen)
        s_removerCentroCosto(CInt(bti.CommandArgument))
    End Sub
    ''' <summary>
    ''' Cost-center percentages are saved only when they add up to exactly 100. Otherwise the
    ''' required-fields message is shown and nothing is written.
    ''' </summary>
    Protected Sub bti_guardarCentroCosto_Click(ByVal sender As Object, ByVal e As ImageClickEventArgs) Handles bti_guardarCentroCosto.Click

        If f_bol_verificarSumaCentrocosto() Then
            lbl_errorSuma.Enabled = False
            lbl_errorSuma.Text = ""
            s_guardarCentroCosto()
        Else
            lbl_errorSuma.Enabled = True
            lbl_errorSuma.Text = f_str_textoDesdeArchivoRecurso("res_mensajes", "camposObligatorios")
        End If


    End Sub
    ''' <summary>
    ''' Save flow: validate row sums, derive values from percentages or redistribute values,
    ''' persist, then rebind the grid from the database. Finally the per-mode and per-category
    ''' enablement is reapplied to the freshly bound rows.
    ''' </summary>
    Protected Sub bti_guardarPorcentaje_Click(ByVal sender As Object, ByVal e As ImageClickEventArgs) Handles bti_guardarPorcentaje.Click
        ' When validation fails the grid keeps the posted text, so the user can correct it without
        ' losing edits.
        If Not f_bol_sumaValida() Then
            lbl_errorSuma.Text = "<br/>" & f_str_textoDesdeArchivoRecurso("res_mensajes", "errorSuma") & "<br/>"
            Exit Sub
        End If
        lbl_errorSuma.Text = ""
        ' In percentage mode this fills the value boxes from the percentages. In value mode it
        ' redistributes values between parent and child rows, so the save reads the adjusted
        ' values.
        f_calcularValoresPorcentajeOrValor()
        s_guardarPorcentajes()
        ' The grid is rebound from stored data so it shows the percentages exactly as they were
        ' saved.
        If rbl_totales.SelectedIndex() = 1 Then
            s_cargarItemsTotal()
            grd_porcentaje.DataSource = m_dtt_items
            grd_porcentaje.DataBind()
            ' Only the totals view turns the minimum-wage box on here.
            Me.s_visibleSalariominimo(True)
        Else
            s_cargarItemsXItems()
            grd_porcentaje.DataSource = m_dtt_items
            grd_porcentaje.DataBind()
        End If
        ' Rebinding recreates the TextBoxes, so enablement has to be applied again.
        ' s_inhabilitarCategorias runs last so that its disabling of rows without a catalog
        ' overrides the enabling done for the mode.
        Me.s_cambiar_porcentajeOrValor()
        s_inhabilitarCategorias()
    End Sub

    ''' <summary>
    ''' Checks every grid row using the boxes of the current mode. In percentage mode the sum must
    ''' equal 100 (50+30+20 passes). In value mode it must equal txt_total (total 1000 with
    ''' 600+300+100 passes). The comparison is an exact Double equality with no tolerance, and CDbl
    ''' throws on empty text.
    ''' </summary>
    Private Function f_bol_sumaValida() As Boolean
        Dim bol_porcentaje As Boolean = Me.rbl_porcentajeOrValor.SelectedIndex = 0
        For Each row As GridViewRow In grd_porcentaje.Rows
            Dim txt_total As TextBox = CType(row.FindControl("txt_total"), TextBox)
            Dim txt_cliente As TextBox = CType(row.FindControl("txt_cliente" & IIf(bol_porcentaje, "", "Valor")), TextBox)
            Dim txt_proveedor As TextBox = CType(row.FindControl("txt_proveedor" & IIf(bol_porcentaje, "", "Valor")), TextBox)
            Dim txt_otro As TextBox = CType(row.FindControl("txt_otro" & IIf(bol_porcentaje, "", "Valor")), TextBox)
            If bol_porcentaje Then
                If CDbl(txt_cliente.Text) + CDbl(txt_proveedor.Text) + CDbl(txt_otro.Text) <> 100 Then
                    Return False
                End If
            Else
                If CDbl(txt_cliente.Text) + CDbl(txt_proveedor.Text) + CDbl(txt_otro.Text) <> CDbl(txt_total.Text) Then
                    Return False
                End If
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Reads the id from the URL and the minimum wage, then loads the page for an existing
    ''' document. If all three document-level percentages are 0 the grid shows one row per item.
    ''' Otherwise it switches the radio list to totals and shows the single "Totales" row.
    ''' </summary>
    Private Sub s_cargarPagina()
        s_parametroURL()
        s_cargarsalariominimo()
        If a_int_idDocumento > 0 Then
            Dim obj_documentoOT As New doc_documento_ot(a_int_idDocumento, f_int_usuarioActual())

            s_cargarCentroCostos()
            s_cargarControlInformacion()

            ' All three document-level percentages at 0 is the state s_guardarItemXItem leaves
            ' behind, so documents saved per item reopen in the per-item view.
            If (obj_documentoOT.a_dbl_porcentajeCliente = 0 And obj_documentoOT.a_dbl_porcentajeDistribuidor = 0 And obj_documentoOT.a_dbl_porcentajeFabricante = 0) Then
                s_cargarItemsXItems()
                grd_porcentaje.DataSource = m_dtt_items
                grd_porcentaje.DataBind()
            Else
                s_cargarItemsTotal()
                rbl_totales.SelectedIndex = 1
                grd_porcentaje.DataSource = m_dtt_items
                grd_porcentaje.DataBind()
                Me.s_visibleSalariominimo(True)
            End If
            ' Rows without a catalog are locked only after the grid is bound, since the loop walks
            ' the bound rows.
            s_inhabilitarCategorias()
        End If
    End Sub
    ''' <summary>
    ''' Points the information control at this document's record in the "doc_documento.ot" table,
    ''' when there is one. It then renders the summary table from f_tbl_Informacion into plain HTML
    ''' for that control.
    ''' </summary>
    Private Sub s_cargarControlInformacion()
        If a_int_idDocumento > 0 Then
            inf_documento.a_int_id = a_int_idDocumento
            inf_documento.a_str_tabla = "doc_documento.ot"
        End If
        inf_documento.s_eligeTabla()
        inf_documento.a_str_textoHtml = f_str_controlToHtmlPlano(f_tbl_Informacion, False)
    End Sub
    ''' <summary>
    ''' Builds a small table: a state row from f_tr_estadoDocumento, then a cell with the linked
    ''' document number, the document name and the client third party's name. With no document it
    ''' returns one empty 100px-high cell that keeps the panel's space.
    ''' </summary>
    Public Function f_tbl_Informacion() As Table
        Dim tbl As New Table
        Dim tr As New TableRow
        Dim td As New TableCell
        Dim lbl_valor As Label
        Dim lbl_etiqueta As Label
        ' Loads the document on first use. It also reloads when the object held has id 0, so a
        ' document that was not yet resolved is fetched again with the current id.
        If m_obj_documento Is Nothing AndAlso a_int_idDocumento > 0 Then
            m_obj_documento = New doc_documento(a_int_idDocumento, f_int_usuarioActual())
        Else
            If Not m_obj_documento Is Nothing AndAlso m_obj_documento.a_int_id = 0 Then
                m_obj_documento = New doc_documento(a_int_idDocumento, f_int_usuarioActual())
            End If
        End If

        If Not m_obj_documento Is Nothing AndAlso m_obj_documento.a_int_id > 0 Then
            With m_obj_documento
                tbl.Controls.Add(f_tr_estadoDocumento(m_obj_documento))
                lbl_valor = New Label
                lbl_etiqueta = New Label
                lbl_valor.CssClass = "lbl_textoInformacion"
                lbl_etiqueta.CssClass = "lbl_etiquetaInformacion"
                lbl_etiqueta.Text = Resources.res_metadata.doc_documento_documento & ": "
                lbl_valor.Text = .a_str_documento
                ' Must come after the document is loaded above, because f_lbl_numeroDoc reads
                ' m_obj_documento directly.
                td.Controls.Add(f_lbl_numeroDoc(m_obj_documento.a_int_id, True))
                td.Controls.Add(New LiteralControl("<br/>"))
                td.Controls.Add(lbl_etiqueta)
                td.Controls.Add(New LiteralControl("<br/>"))
                td.Controls.Add(lbl_valor)

                lbl_valor = New Label
                lbl_etiqueta = New Label
                lbl_valor.CssClass = "lbl_textoInformacion"
                lbl_etiqueta.CssClass = "lbl_etiquetaInformacion"
                lbl_etiqueta.Text = Resources.res_metadata.ter_tercero_tercero & ": "
                ' The client name is looked up through ter_tercero with the document's
                ' a_int_id_tercero_cliente.
                lbl_valor.Text = (New ter_tercero(.a_int_id_tercero_cliente, -1)).a_str_tercero
                td.Controls.Add(New LiteralControl("<br/>"))
                td.Controls.Add(lbl_etiqueta)
                td.Controls.Add(New LiteralControl("<br/>"))
                td.Controls.Add(lbl_valor)



            End With
            tr.Controls.Add(td)

            ' A second, top-aligned cell is added to the row after the text cell.
            td = New TableCell
            td.VerticalAlign = VerticalAlign.Top

            tr.Controls.Add(td)
        Else
            td.Style.Add("height", "100px")
        End If
        tbl.Controls.Add(tr)
        Return tbl
    End Function

    ''' <summary>
    ''' Returns a row that is empty unless the document has a state. When it has one, the cell
    ''' contains a nested HTML table with the state name, an optional reason line, and a 10px bar
    ''' filled with the state's color.
    ''' </summary>
    Protected Function f_tr_estadoDocumento(ByVal p_obj_doc As doc_documento) As TableRow
        Dim tr As New TableRow
        Dim td As New TableCell
        If p_obj_doc.a_int_id_estadoTipoDocumento > 0 Then
            Dim obj_estadoTD As New doc_estadoTipoDocumento(p_obj_doc.a_int_id_estadoTipoDocumento, f_int_usuarioActual())
            td.Controls.Add(New LiteralControl("<table cellspacing=0 cellpadding=0 border=0>"))
            td.Controls.Add(New LiteralControl("<tr>"))
            td.Controls.Add(New LiteralControl("<td class='estado_documento_etiqueta'>"))
            td.Controls.Add(New LiteralControl(obj_estadoTD.a_str_estadoTipoDocumento))
            td.Controls.Add(New LiteralControl("</td>"))
            td.Controls.Add(New LiteralControl("</tr>"))

            ' The reason line is added only when the document carries a reason id greater than 0.
            If p_obj_doc.a_int_id_motivoestado > 0 Then
                Dim obj_motivoEstado As New doc_motivoestado(p_obj_doc.a_int_id_motivoestado, f_int_usuarioActual())
                td.Controls.Add(New LiteralControl("<tr>"))
                td.Controls.Add(New LiteralControl("<td class='estado_documento_etiqueta'>"))
                td.Controls.Add(New LiteralControl(Resources.res_metadata.doc_motivoestado_motivoestado))
                td.Controls.Add(New LiteralControl("<span class='estado_documento_texto'>&nbsp;" & obj_motivoEstado.a_str_motivoestado))
                td.Controls.Add(New LiteralControl("</span></td>"))
                td.Controls.Add(New LiteralControl("</tr>"))
            End If

            td.Controls.Add(New LiteralControl("<tr>"))
            ' '#' is prepended here, so a_str_color is expected to hold only the hex digits of the
            ' color.
            td.Controls.Add(New LiteralControl("<td style='width:100%;background-color:#" & obj_estadoTD.a_str_color & "'>"))

            td.Controls.Add(New LiteralControl("<img alt='' src='../../images/interfaz/spacer.gif' style='height:10px'/>"))
            td.Controls.Add(New LiteralControl("</td>"))
            td.Controls.Add(New LiteralControl("</tr>"))
            td.Controls.Add(New LiteralControl("</table>"))
        End If
        tr.Controls.Add(td)
        Return tr
    End Function

    ''' <summary>
    ''' Label text is "prefix - number" taken from m_obj_documento. When p_bln_link is true it
    ''' becomes an anchor to the page for the document's type. The query id comes from p_int_id, so
    ''' callers pass the same document id to keep the link and the text in agreement.
    ''' </summary>
    Public Function f_lbl_numeroDoc(ByVal p_int_id As Integer, ByVal p_bln_link As Boolean) As Label
        Dim lbl_numeroDoc As New Label
        'proposito del metodo: generar un link personalizado a partir del prefijo y nro. de documento

        lbl_numeroDoc.Text = m_obj_documento.a_str_prefijo & " - " & m_obj_documento.a_int_documento_numero
        lbl_numeroDoc.CssClass = "lbl_docResaltado"
        'verificar si hay link , si es asi crearlo a partir del prefijo y el nuemro de documento
        If p_bln_link Then
            ' Converting the type id to enu_tipoDocumento and calling ToString gives the member
            ' name, which forms the page name doc_documento_<name>.aspx. A type id with no
            ' matching member would give its digits instead.
            lbl_numeroDoc.Text = "<a class='lbl_docResaltado' style='text-decoration:underline;cursor:pointer' href='doc_documento_" & CType(m_obj_documento.a_int_id_tipodocumento, enu_tipoDocumento).ToString & ".aspx?id=" & p_int_id & "'>" & lbl_numeroDoc.Text & "</a>"
        End If

        Return lbl_numeroDoc
    End Function


    ''' <summary>
    ''' In the per-item view, rows whose item has id_catalogo 0 get every input disabled and a
    ''' checkbox that lets client script re-enable them. All other rows, and every row in the totals
    ''' view, hide that checkbox and get extra indentation instead.
    ''' </summary>
    Private Sub s_inhabilitarCategorias()


        For Each row As GridViewRow In grd_porcentaje.Rows

            Dim lbl_id As Label = CType(row.FindControl("lbl_id_item"), Label)
            ' Each row's item is read back from the database to learn its catalog id, which means
            ' one lookup per grid row.
            Dim doc_item As New doc_itemDocumento(CInt(lbl_id.Text), -1)
            If (rbl_totales.SelectedIndex <> 1) And doc_item.a_int_id_catalogo = 0 Then
                Dim txt_box As TextBox = CType(row.FindControl("txt_cliente"), TextBox)
                txt_box.Enabled = False
                txt_box = CType(row.FindControl("txt_clienteValor"), TextBox)
                txt_box.Enabled = False
                txt_box = CType(row.FindControl("txt_clienteSalariominimo"), TextBox)
                txt_box.Enabled = False
                txt_box = CType(row.FindControl("txt_proveedor"), TextBox)
                txt_box.Enabled = False
                txt_box = CType(row.FindControl("txt_proveedorValor"), TextBox)
                txt_box.Enabled = False
                txt_box = CType(row.FindControl("txt_proveedorSalariominimo"), TextBox)
                txt_box.Enabled = False
                txt_box = CType(row.FindControl("txt_otro"), TextBox)
                txt_box.Enabled = False
                txt_box = CType(row.FindControl("txt_otroValor"), TextBox)
                txt_box.Enabled = False
                txt_box = CType(row.FindControl("txt_otroSalariominimo"), TextBox)
                txt_box.Enabled = False
                txt_box = CType(row.FindControl("txt_total"), TextBox)
                txt_box.Enabled = False

                Dim chb_habilitar As CheckBox = CType(row.FindControl("chb_habilitar"), CheckBox)
                ' s_habilitarTXT receives the checkbox id, item id, row client id, grid row count
                ' and the current mode index, so it can enable the right set of boxes on the
                ' client.
                chb_habilitar.Attributes("onclick") = "javascript:s_habilitarTXT('" & chb_habilitar.ClientID & "','" _
                                                & doc_item.a_int_id & "','" & row.ClientID & "'," & grd_porcentaje.Rows.Count _
                                                & "," & rbl_porcentajeOrValor.SelectedIndex & ");"
            Else
                Dim chb_habilitar As CheckBox = CType(row.FindControl("chb_habilitar"), CheckBox)
                chb_habilitar.Visible = False
                Dim lbl_espacios As Label = CType(row.FindControl("lbl_espacios"), Label)
                ' The spaces are appended to the label. A fresh DataBind resets the label text, so
                ' the indentation does not pile up across rebinds.
                lbl_espacios.Text &= f_str_espacios(5)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Reads the "salariominimo" general parameter of the "ots" group for the current company. It
    ''' is placed in a box whose ClientID the minimum-wage scripts read.
    ''' </summary>
    Public Sub s_cargarsalariominimo()
        txt_salariominimo.Text = Aplicacion.f_str_parametroGeneral("salariominimo", "ots", web.f_str_empresaActual("gen_config"))
    End Sub

    ''' <summary>
    ''' Request.QueryString returns Nothing when "d" is absent, and Nothing = "" is True in VB, so a
    ''' missing or empty value gives 0. A non-numeric value fails when it is converted to the
    ''' Integer property.
    ''' </summary>
    Private Sub s_parametroURL()
        If Not Request.QueryString("d") = "" Then
            a_int_idDocumento = Request.QueryString("d")
        Else
            a_int_idDocumento = 0
        End If

    End Sub


    ''' <summary>
    ''' Each tab is written as "name,query|", so both the item tab and the incentive tab link back
    ''' with the same document id. The active tab is set after binding.
    ''' </summary>
    Private Sub s_crearTabs()
        'Crear los tabs dinámicos
        Tabs.a_str_parametrosLink = "itemDocumento,d=" & a_int_idDocumento & "|incentivos,d=" & a_int_idDocumento & "|"

        ' Cargar los tabs
        Tabs.s_enlazar()
        Tabs.a_str_tabActivo = "quienPaga"

    End Sub


#Region "Centros de costo"
    ''' <summary>
    ''' Loads only active cost-center links for this document, with the center name aliased to
    ''' centroCosto. The search filter is updated from the same table before the grid is bound.
    ''' </summary>
    Private Sub s_cargarCentroCostos()
        Dim dtt_centros As DataTable = doc_documento_ot_centroCosto.f_dttdoc_documento_ot_centroCostos("active=1 and [id_documento.ot]=" & a_int_idDocumento, "", "id,id_centroCosto,doc_centroCosto_centroCosto as centroCosto,porcentaje", f_str_empresaActual("doc_documento.ot"))
        s_filtroCentrosCosto(dtt_centros)
        grd_centroCosto.DataSource = dtt_centros
        grd_centroCosto.DataBind()
    End Sub
    ''' <summary>
    ''' Builds a comma list of attached center ids and excludes them from the search. For example,
    ''' ids 3 and 7 give "id not in(3,7)", and an empty table clears the filter. The search is
    ''' rebound in both cases.
    ''' </summary>
    Private Sub s_filtroCentrosCosto(ByVal p_dtt As DataTable)
        Dim filtro As String = f_str_campoToComas(p_dtt, "id_centroCosto", ",")
        If Not filtro = "" Then
            bus_centroCosto.a_str_filtros = "id not in(" & filtro & ")"
            bus_centroCosto.s_enlazar()
        Else
            bus_centroCosto.a_str_filtros = ""
            bus_centroCosto.s_enlazar()
        End If
    End Sub

    ''' <summary>
    ''' Looks for an existing link between this center and this document, active or not. A match is
    ''' reactivated with the "1" flag. Otherwise a new link is inserted with percentage 0 and the
    ''' center's name. Any message is shown in lbl_mensajeCentro.
    ''' </summary>
    Private Sub s_agregarCentroCosto(ByVal p_int_idCentro As Integer)
        Dim strError As String = ""
        Dim dt As DataTable = doc_documento_ot_centroCosto.f_dttdoc_documento_ot_centroCostos("id_centroCosto=" & p_int_idCentro & " and [id_documento.ot]=" & a_int_idDocumento, "", "id", f_str_empresaActual("doc_documento.ot"))
        If dt.Rows.Count > 0 Then
            ' Only the first matching link is reactivated.
            lbl_mensajeCentro.Text = doc_documento_ot_centroCosto.f_strActivarXID(dt.Rows(0)("id"), "1", f_int_usuarioActual(), Nothing)

        Else
            Dim obj_centro As New doc_centroCosto(p_int_idCentro, f_int_usuarioActual)
            Dim obj_doc_ot_centro As New doc_documento_ot_centroCosto(f_int_usuarioActual)
            obj_doc_ot_centro.a_dbl_porcentaje = 0.0
            obj_doc_ot_centro.a_int_id_centroCosto = p_int_idCentro
            obj_doc_ot_centro.a_int_id_documento_ot = a_int_idDocumento
            obj_doc_ot_centro.a_str_documento_ot_centroCosto = obj_centro.a_str_centroCosto


            strError = obj_doc_ot_centro.f_strInsertar(f_str_licencia(True), f_str_empresaActual("doc_documento.ot"), Nothing)

            If Not strError = "" Then
                lbl_mensajeCentro.Text = strError
            End If
        End If

    End Sub

#End Region

#Region "Items"

    ''' <summary>
    ''' Loads all items of the document ordered by parent, with the percentage columns aliased to
    ''' cliente, proveedor and fabricante. It then rebuilds the flat table bound to the grid,
    ''' starting the tree walk at parent 0, which marks top-level items.
    ''' </summary>
    Private Sub s_cargarItemsXItems()
        m_dtv_items = New DataView(doc_itemDocumento.f_dttdoc_itemDocumentos("id_documento=" & a_int_idDocumento, "id_itemdocumento_superior", "id,itemDocumento as item,id_itemDocumento_superior,porcentajeCliente as cliente,porcentajeDistribuidor as proveedor,porcentajeFabricante as fabricante,totalEjecutado,totalPlaneado,id_catalogo", f_str_empresaActual("doc_itemDocumento")), "", "", DataViewRowState.CurrentRows)
        m_dtt_items = New DataTable
        m_dtt_items.Columns.Add("id")
        m_dtt_items.Columns.Add("item")
        m_dtt_items.Columns.Add("itemPadre")
        m_dtt_items.Columns.Add("item_espacio")
        m_dtt_items.Columns.Add("fabricante", GetType(Double))
        m_dtt_items.Columns.Add("proveedor", GetType(Double))
        m_dtt_items.Columns.Add("cliente", GetType(Double))
        m_dtt_items.Columns.Add("clientevalor", GetType(Double))
        m_dtt_items.Columns.Add("proveedorvalor", GetType(Double))
        m_dtt_items.Columns.Add("fabricantevalor", GetType(Double))
        m_dtt_items.Columns.Add("Diferencia", GetType(String))
        m_dtt_items.Columns.Add("Total", GetType(Double))

        s_estructuraItemXItems(0, "")
    End Sub
    ''' <summary>
    ''' Adds the children of p_int_idSuperior depth-first, each followed by its own subtree, with
    ''' three more spaces of indentation per level. The loop runs over a ToTable copy because the
    ''' recursive call changes the shared view's RowFilter.
    ''' </summary>
    Private Sub s_estructuraItemXItems(ByVal p_int_idSuperior As Integer, ByVal p_str_TAB As String)


        m_dtv_items.RowFilter = "id_itemdocumento_superior=" & p_int_idSuperior
        Dim obj_doc As doc_documento_ot = New doc_documento_ot(a_int_idDocumento, f_int_usuarioActual())
        Dim dr_nuevo As DataRow
        Dim str_regla As String
        Dim obj_dtrConsulta As DataRow


        ' When the document distributes by cost centers, percentages are shown only for items
        ' whose chosen total is above 0, and the others show 0. The branch below always shows the
        ' stored percentages.
        If obj_doc.a_bol_distribuyeCentros Then
            For Each obj_dtrConsulta In m_dtv_items.ToTable().Rows

                str_regla = ""
                ' Activity items and other items can follow different flow rules, so the total
                ' column is chosen for each item.
                If Catalogo.f_bol_esActividad(obj_dtrConsulta("id_catalogo")) Then
                    str_regla = m_str_reglaFlujoDocActividades
                Else
                    str_regla = m_str_reglaFlujoDoc
                End If
                dr_nuevo = m_dtt_items.NewRow
                dr_nuevo("id") = obj_dtrConsulta("id")
                dr_nuevo("item") = obj_dtrConsulta("item")
                dr_nuevo("itemPadre") = obj_dtrConsulta("id_itemDocumento_superior")
                dr_nuevo("item_espacio") = p_str_TAB
                ' "total" & "Ejecutado" gives the column name totalEjecutado, and "total" &
                ' "Planeado" gives totalPlaneado.
                If obj_dtrConsulta("total" & str_regla) > 0 Then
                    dr_nuevo("fabricante") = Math.Round(obj_dtrConsulta("fabricante"), 1)
                    dr_nuevo("proveedor") = Math.Round(obj_dtrConsulta("proveedor"), 1)
                    dr_nuevo("cliente") = Math.Round(obj_dtrConsulta("cliente"), 1)
                Else
                    dr_nuevo("fabricante") = 0
                    dr_nuevo("proveedor") = 0
                    dr_nuevo("cliente") = 0
                End If

                ' Value equals percentage times total divided by 100, computed from the unrounded
                ' stored percentage. For example, cliente 25 with total 800 gives 200.
                dr_nuevo("clientevalor") = obj_dtrConsulta("cliente") * obj_dtrConsulta("total" & str_regla) / 100
                dr_nuevo("fabricantevalor") = obj_dtrConsulta("fabricante") * obj_dtrConsulta("total" & str_regla) / 100
                dr_nuevo("proveedorvalor") = obj_dtrConsulta("proveedor") * obj_dtrConsulta("total" & str_regla) / 100
                If rbl_porcentajeOrValor.SelectedIndex() = 1 Then
                    ' In value mode the difference is the unassigned money shown as text. Total
                    ' 800 with values 200+300+200 gives " $  100".
                    dr_nuevo("Diferencia") = " $  " & (obj_dtrConsulta("total" & str_regla) - (dr_nuevo("proveedorvalor") + dr_nuevo("fabricantevalor") + dr_nuevo("clientevalor")))
                Else
                    ' In percentage mode the difference is 100 minus the three percentages,
                    ' rounded to one decimal and shown with " %". For example, 25+30+40 gives "5
                    ' %".
                    dr_nuevo("Diferencia") = 100 - (obj_dtrConsulta("cliente") + obj_dtrConsulta("fabricante") + obj_dtrConsulta("proveedor"))
                    dr_nuevo("Diferencia") = "" & Math.Round(CDbl(dr_nuevo("Diferencia")), 1) & " %"
                End If
                dr_nuevo("Total") = obj_dtrConsulta("total" & str_regla)
                m_dtt_items.Rows.Add(dr_nuevo)
                ' Recursing right after the parent is added keeps children directly under their
                ' parent in the grid order. s_guardarItemXItem relies on that parent-first order.
                s_estructuraItemXItems(dr_nuevo("id"), f_str_espacios(3) & p_str_TAB)
            Next

        Else
            For Each obj_dtrConsulta In m_dtv_items.ToTable().Rows

                str_regla = ""
                If Catalogo.f_bol_esActividad(obj_dtrConsulta("id_catalogo")) Then
                    str_regla = m_str_reglaFlujoDocActividades
                Else
                    str_regla = m_str_reglaFlujoDoc
                End If
                dr_nuevo = m_dtt_items.NewRow

                dr_nuevo("id") = obj_dtrConsulta("id")
                dr_nuevo("item") = obj_dtrConsulta("item")
                dr_nuevo("itemPadre") = obj_dtrConsulta("id_itemDocumento_superior")
                dr_nuevo("item_espacio") = p_str_TAB


                dr_nuevo("fabricante") = Math.Round(obj_dtrConsulta("fabricante"), 1)
                dr_nuevo("proveedor") = Math.Round(obj_dtrConsulta("proveedor"), 1)
                dr_nuevo("cliente") = Math.Round(obj_dtrConsulta("cliente"), 1)
                dr_nuevo("clientevalor") = obj_dtrConsulta("cliente") * obj_dtrConsulta("total" & str_regla) / 100
                dr_nuevo("fabricantevalor") = obj_dtrConsulta("fabricante") * obj_dtrConsulta("total" & str_regla) / 100
                dr_nuevo("proveedorvalor") = obj_dtrConsulta("proveedor") * obj_dtrConsulta("total" & str_regla) / 100
                If rbl_porcentajeOrValor.SelectedIndex() = 1 Then
                    ' Same formula as the distributing branch, with the three values recomputed
                    ' inline.
                    dr_nuevo("Diferencia") = " $  " & (obj_dtrConsulta("total" & str_regla) - (((obj_dtrConsulta("proveedor") * obj_dtrConsulta("total" & str_regla) / 100) + (obj_dtrConsulta("fabricante") * obj_dtrConsulta("total" & str_regla) / 100) + (obj_dtrConsulta("cliente") * obj_dtrConsulta("total" & str_regla) / 100))))
                Else
                    dr_nuevo("Diferencia") = 100 - (obj_dtrConsulta("cliente") + obj_dtrConsulta("fabricante") + obj_dtrConsulta("proveedor"))
                    dr_nuevo("Diferencia") = "" & Math.Round(CDbl(dr_nuevo("Diferencia")), 1) & " %"
                End If
                dr_nuevo("Total") = obj_dtrConsulta("total" & str_regla)
                m_dtt_items.Rows.Add(dr_nuevo)
                s_estructuraItemXItems(dr_nuevo("id"), f_str_espacios(3) & p_str_TAB)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Builds the single "Totales" row from the document-level percentages. Only the parent,
    ''' catalog and total columns are needed, because the row's amount is the sum of the top-level
    ''' item totals.
    ''' </summary>
    Private Sub s_cargarItemsTotal()
        m_dtv_items = New DataView(doc_itemDocumento.f_dttdoc_itemDocumentos("id_documento=" & a_int_idDocumento, "id_itemdocumento_superior", "id_itemdocumento_superior,id_catalogo,totalEjecutado,totalPlaneado", f_str_empresaActual("doc_itemDocumento")), "", "", DataViewRowState.CurrentRows)
        m_dtt_items = New DataTable
        m_dtt_items.Columns.Add("id")
        m_dtt_items.Columns.Add("item")
        m_dtt_items.Columns.Add("itemPadre")
        m_dtt_items.Columns.Add("item_espacio")
        m_dtt_items.Columns.Add("fabricante", GetType(Double))
        m_dtt_items.Columns.Add("proveedor", GetType(Double))
        m_dtt_items.Columns.Add("cliente", GetType(Double))
        m_dtt_items.Columns.Add("clientevalor", GetType(Double))
        m_dtt_items.Columns.Add("proveedorvalor", GetType(Double))
        m_dtt_items.Columns.Add("fabricantevalor", GetType(Double))
        m_dtt_items.Columns.Add("Diferencia", GetType(String))
        m_dtt_items.Columns.Add("Total", GetType(Double))

        s_estructuraItemTotal(0, "")
    End Sub

    ''' <summary>
    ''' Sums the chosen total of top-level items only, then fills one row whose id is the document
    ''' id. For example, roots of 1000 and 500 give a total of 1500, and cliente 20% gives a value
    ''' of 300.
    ''' </summary>
    Private Sub s_estructuraItemTotal(ByVal p_int_idSuperior As Integer, ByVal p_str_TAB As String)
        Dim str_regla As String
        Dim dbl_total As Double = 0
        Dim obj_doc As doc_documento_ot = New doc_documento_ot(a_int_idDocumento, f_int_usuarioActual())

        Dim dr_nuevo As DataRow = m_dtt_items.NewRow
        Dim obj_dtrConsulta As DataRow
        m_dtv_items.RowStateFilter = System.Data.DataViewRowState.CurrentRows
        ' The parent filter compares against the text '0', and the DataView expression converts it
        ' for the comparison.
        m_dtv_items.RowFilter = "id_itemdocumento_superior='0'"
        For Each obj_dtrConsulta In m_dtv_items.ToTable().Rows
            str_regla = ""
            If Catalogo.f_bol_esActividad(obj_dtrConsulta("id_catalogo")) Then
                str_regla = m_str_reglaFlujoDocActividades
            Else
                str_regla = m_str_reglaFlujoDoc
            End If
            dbl_total = dbl_total + obj_dtrConsulta("total" & str_regla)
        Next


        If obj_doc.a_bol_distribuyeCentros Then
            dr_nuevo("id") = a_int_idDocumento
            dr_nuevo("item") = "Totales"
            dr_nuevo("item_espacio") = p_str_TAB
            dr_nuevo("itemPadre") = "id_itemDocumento_superior"
            ' When distributing by cost centers and the total is 0, the percentages show as 0,
            ' mirroring the per-item view.
            If dbl_total > 0 Then
                dr_nuevo("fabricante") = obj_doc.a_dbl_porcentajeFabricante
                dr_nuevo("proveedor") = obj_doc.a_dbl_porcentajeDistribuidor
                dr_nuevo("cliente") = obj_doc.a_dbl_porcentajeCliente
            Else
                dr_nuevo("fabricante") = 0
                dr_nuevo("proveedor") = 0
                dr_nuevo("cliente") = 0
            End If

            dr_nuevo("clientevalor") = obj_doc.a_dbl_porcentajeCliente * dbl_total / 100
            dr_nuevo("fabricantevalor") = obj_doc.a_dbl_porcentajeFabricante * dbl_total / 100
            dr_nuevo("proveedorvalor") = obj_doc.a_dbl_porcentajeDistribuidor * dbl_total / 100
            If rbl_porcentajeOrValor.SelectedIndex() = 1 Then
                dr_nuevo("Diferencia") = " $  " & (dbl_total - (dr_nuevo("clientevalor") + dr_nuevo("fabricantevalor") + dr_nuevo("proveedorvalor")))
            Else
                dr_nuevo("Diferencia") = 100 - (obj_doc.a_dbl_porcentajeFabricante + obj_doc.a_dbl_porcentajeDistribuidor + obj_doc.a_dbl_porcentajeCliente)
                dr_nuevo("Diferencia") = "" & Math.Round(CDbl(dr_nuevo("Diferencia")), 1) & " %"
            End If
            dr_nuevo("Total") = dbl_total
        Else
            dr_nuevo("id") = a_int_idDocumento
            dr_nuevo("item") = "Totales"
            dr_nuevo("itemPadre") = "id_itemDocumento_superior"
            dr_nuevo("item_espacio") = p_str_TAB


            dr_nuevo("fabricante") = obj_doc.a_dbl_porcentajeFabricante
            dr_nuevo("proveedor") = obj_doc.a_dbl_porcentajeDistribuidor
            dr_nuevo("cliente") = obj_doc.a_dbl_porcentajeCliente
            dr_nuevo("clientevalor") = obj_doc.a_dbl_porcentajeCliente * dbl_total / 100
            dr_nuevo("fabricantevalor") = obj_doc.a_dbl_porcentajeFabricante * dbl_total / 100
            dr_nuevo("proveedorvalor") = obj_doc.a_dbl_porcentajeDistribuidor * dbl_total / 100
            If rbl_porcentajeOrValor.SelectedIndex() = 1 Then
                dr_nuevo("Diferencia") = " $  " & (dbl_total - ((obj_doc.a_dbl_porcentajeDistribuidor * dbl_total / 100) + (obj_doc.a_dbl_porcentajeFabricante * dbl_total / 100) + (obj_doc.a_dbl_porcentajeCliente * dbl_total / 100)))
            Else
                ' In this branch the percentage difference is shown without rounding to one
                ' decimal.
                dr_nuevo("Diferencia") = "" & (100 - (obj_doc.a_dbl_porcentajeFabricante + obj_doc.a_dbl_porcentajeDistribuidor + obj_doc.a_dbl_porcentajeCliente)) & " %"
            End If
            dr_nuevo("Total") = dbl_total
        End If
        m_dtt_items.Rows.Add(dr_nuevo)

    End Sub


    ''' <summary>
    ''' Writes each grid row's percentage back to its link record, using the link id held in lbl_id.
    ''' The text goes through VB's implicit String-to-Double conversion. Error texts from every row
    ''' are joined and shown together.
    ''' </summary>
    Private Sub s_guardarCentroCosto()
        Dim strError As String = ""
        Dim obj_doc As doc_documento_ot_centroCosto
        For Each row As GridViewRow In grd_centroCosto.Rows
            Dim lbl_id As Label = CType(row.FindControl("lbl_id"), Label)
            Dim txt_porcentaje As TextBox = CType(row.FindControl("txt_porcentaje"), TextBox)
            obj_doc = New doc_documento_ot_centroCosto(CInt(lbl_id.Text), 0)
            obj_doc.a_dbl_porcentaje = txt_porcentaje.Text()
            strError &= obj_doc.f_strActualizar(Nothing)
        Next
        If Not strError = "" Then
            lbl_mensajeCentro.Text = strError
        End If
    End Sub


#End Region

    ''' <summary>
    ''' Resets the list of updated ids and reloads the item data, which the save routines read:
    ''' s_guardarTotal reads m_dtv_items and s_actualizarHijos reads m_dtt_items. It then dispatches
    ''' by view and by mode, passing "Valor" as the suffix of the value boxes.
    ''' </summary>
    Private Sub s_guardarPorcentajes()
        m_intV_idItemsActualizados = New ArrayList
        If rbl_totales.SelectedIndex() = 1 Then
            s_cargarItemsTotal()
            If Me.rbl_porcentajeOrValor.SelectedIndex() = 1 Then
                s_guardarTotal("Valor")
            Else
                s_guardarTotal("")
            End If
        Else
            s_cargarItemsXItems()
            If Me.rbl_porcentajeOrValor.SelectedIndex() = 1 Then
                s_guardarItemXItem("Valor")
            Else
                s_guardarItemXItem("")
                ' In the per-item percentage path the category recalculation runs here and again
                ' at the end of s_guardarItemXItem.
                s_actualizarcategorasPorcentaje()
            End If
        End If

        s_inhabilitarCategorias()
    End Sub

    ''' <summary>
    ''' The grid holds only the "Totales" row here, so this writes the document-level percentages.
    ''' In value mode each value is turned into a percentage of the summed top-level totals. For
    ''' example, a total of 1500 with a cliente value of 300 gives 20.
    ''' </summary>
    Protected Sub s_guardarTotal(ByVal p_str As String)
        'Proposito del metodo: recorrer el gridView y obtener los porcentajes de cada fila y guardarlos
        Dim strError As String = ""
        Dim dbl_total As Double = 0
        m_dtv_items.RowStateFilter = System.Data.DataViewRowState.CurrentRows
        m_dtv_items.RowFilter = "id_itemdocumento_superior='0'"
        For Each obj_dtrConsulta As DataRow In m_dtv_items.ToTable().Rows
            Dim str_regla As String = ""
            If Catalogo.f_bol_esActividad(obj_dtrConsulta("id_catalogo")) Then
                str_regla = m_str_reglaFlujoDocActividades
            Else
                str_regla = m_str_reglaFlujoDoc
            End If
            dbl_total = dbl_total + obj_dtrConsulta("total" & str_regla)
        Next

        For Each row As GridViewRow In grd_porcentaje.Rows
            ' The document is reloaded for each row, so its other stored fields are kept when it
            ' is updated.
            Dim obj_doc = New doc_documento_ot(a_int_idDocumento, 0)

            Dim txt As TextBox
            If p_str = "" Then
                txt = CType(row.FindControl("txt_proveedor" & p_str), TextBox)
                obj_doc.a_dbl_porcentajeDistribuidor = txt.Text()
                txt = CType(row.FindControl("txt_otro" & p_str), TextBox)
                obj_doc.a_dbl_porcentajeFabricante = txt.Text()
                txt = CType(row.FindControl("txt_cliente" & p_str), TextBox)
                obj_doc.a_dbl_porcentajeCliente = txt.Text()
            Else
                txt = CType(row.FindControl("txt_proveedor" & p_str), TextBox)
                ' IIf evaluates both arguments, so the division still runs when the total is 0.
                ' The result is discarded and the stored percentage is kept.
                obj_doc.a_dbl_porcentajeDistribuidor = IIf(dbl_total = 0, obj_doc.a_dbl_porcentajeDistribuidor, txt.Text() * 100 / dbl_total)
                txt = CType(row.FindControl("txt_otro" & p_str), TextBox)
                obj_doc.a_dbl_porcentajeFabricante = IIf(dbl_total = 0, obj_doc.a_dbl_porcentajeFabricante, txt.Text() * 100 / dbl_total)
                txt = CType(row.FindControl("txt_cliente" & p_str), TextBox)
                obj_doc.a_dbl_porcentajeCliente = IIf(dbl_total = 0, obj_doc.a_dbl_porcentajeCliente, txt.Text() * 100 / dbl_total)
            End If
            strError &= obj_doc.f_strActualizar(Nothing)
        Next
        ' Update errors are appended after any text already in lbl_errorSuma.
        lbl_errorSuma.Text &= strError
    End Sub
    ''' <summary>
    ''' Saves one row at a time. Rows with a visible checkbox are saved only when checked, and then
    ''' cascade their percentages to every descendant. Other rows are saved unless a cascade already
    ''' wrote them. Finally, categories are recomputed and the document-level percentages are
    ''' cleared.
    ''' </summary>
    Protected Sub s_guardarItemXItem(ByVal p_str As String)
        Dim strError As String = ""
        Dim dbl_total As Double = 0


        For Each row As GridViewRow In grd_porcentaje.Rows
            ' Each row's own total is used to turn values into percentages. For example, total 400
            ' with a proveedor value of 100 gives 25.
            dbl_total = CDbl(CType(row.FindControl("txt_total"), TextBox).Text)
            Dim cbx As CheckBox = CType(row.FindControl("chb_habilitar"), CheckBox)
            If cbx.Visible Then
                If cbx.Checked Then
                    Dim lbl_id As Label = CType(row.FindControl("lbl_id_item"), Label)
                    Dim obj_doc As doc_itemDocumento
                    obj_doc = New doc_itemDocumento(CInt(lbl_id.Text), 0)

                    Dim txt As TextBox = CType(row.FindControl("txt_proveedor" & p_str), TextBox)
                    ' The factor is 1 in percentage mode, so the typed percentage is stored. In
                    ' value mode it is 100/total. When the total is 0 in value mode, the stored
                    ' percentage is kept.
                    obj_doc.a_dbl_porcentajeDistribuidor = IIf(p_str <> "" And dbl_total = 0, obj_doc.a_dbl_porcentajeDistribuidor, txt.Text() * IIf(p_str = "", 1, 100 / dbl_total))
                    txt = CType(row.FindControl("txt_otro" & p_str), TextBox)
                    obj_doc.a_dbl_porcentajeFabricante = IIf(p_str <> "" And dbl_total = 0, obj_doc.a_dbl_porcentajeFabricante, txt.Text() * IIf(p_str = "", 1, 100 / dbl_total))
                    txt = CType(row.FindControl("txt_cliente" & p_str), TextBox)
                    obj_doc.a_dbl_porcentajeCliente = IIf(p_str <> "" And dbl_total = 0, obj_doc.a_dbl_porcentajeCliente, txt.Text() * IIf(p_str = "", 1, 100 / dbl_total))
                    strError &= obj_doc.f_strActualizar(Nothing)
                    ' Because rows are in parent-first order, descendants are recorded here before
                    ' their own rows come up, and the check below skips them.
                    s_actualizarHijos(obj_doc)
                End If
            Else
                Dim lbl_id As Label = CType(row.FindControl("lbl_id_item"), Label)
                Dim obj_doc As doc_itemDocumento
                obj_doc = New doc_itemDocumento(CInt(lbl_id.Text), 0)
                ' Skips items that a checked ancestor already set, so a child's own row does not
                ' overwrite the cascaded values.
                If Not m_intV_idItemsActualizados.Contains(obj_doc.a_int_id) Then
                    If p_str = "" Then
                        Dim txt As TextBox = CType(row.FindControl("txt_proveedor"), TextBox)
                        obj_doc.a_dbl_porcentajeDistribuidor = txt.Text()
                        txt = CType(row.FindControl("txt_otro"), TextBox)
                        obj_doc.a_dbl_porcentajeFabricante = txt.Text()
                        txt = CType(row.FindControl("txt_cliente"), TextBox)
                        obj_doc.a_dbl_porcentajeCliente = txt.Text()
                        strError &= obj_doc.f_strActualizar(Nothing)
                    Else
                        Dim txt As TextBox = CType(row.FindControl("txt_proveedor" & p_str), TextBox)
                        obj_doc.a_dbl_porcentajeDistribuidor = IIf(dbl_total = 0, obj_doc.a_dbl_porcentajeDistribuidor, txt.Text() * 100 / dbl_total)
                        txt = CType(row.FindControl("txt_otro" & p_str), TextBox)
                        obj_doc.a_dbl_porcentajeFabricante = IIf(dbl_total = 0, obj_doc.a_dbl_porcentajeFabricante, txt.Text() * 100 / dbl_total)
                        txt = CType(row.FindControl("txt_cliente" & p_str), TextBox)
                        obj_doc.a_dbl_porcentajeCliente = IIf(dbl_total = 0, obj_doc.a_dbl_porcentajeCliente, txt.Text() * 100 / dbl_total)
                        strError &= obj_doc.f_strActualizar(Nothing)
                    End If
                End If
            End If

        Next

        ' Parents are then recomputed from their children's weighted percentages.
        s_actualizarcategorasPorcentaje()
        Dim doc_doc = New doc_documento_ot(a_int_idDocumento, f_int_usuarioActual())
        ' The cost-center distribution flag follows the mode used to save: true for value mode,
        ' false for percentage mode. The item loaders read it to decide whether zero-total items
        ' show percentages.
        If p_str = "" Then
            doc_doc.a_bol_distribuyeCentros = False
        Else
            doc_doc.a_bol_distribuyeCentros = True
        End If

        ' Clearing the three document percentages makes s_cargarPagina reopen the document in the
        ' per-item view.
        doc_doc.a_dbl_porcentajeDistribuidor = 0
        doc_doc.a_dbl_porcentajeFabricante = 0
        doc_doc.a_dbl_porcentajeCliente = 0
        strError &= doc_doc.f_strActualizar(Nothing)
        lbl_errorSuma.Text &= strError

    End Sub

    ''' <summary>
    ''' In percentage mode it fills each row's value boxes with percentage/100 times total, skipping
    ''' rows whose total is 0. For example, 25% of 800 gives 200. In value mode it hands over to
    ''' s_actualizaritemsValor. The result is always True.
    ''' </summary>
    Public Function f_calcularValoresPorcentajeOrValor() As Boolean
        If Me.rbl_porcentajeOrValor.SelectedIndex() = 0 Then
            For Each row As GridViewRow In grd_porcentaje.Rows
                Dim txt_porcentaje As TextBox
                Dim txt_valor As TextBox
                Dim txt_total = CType(row.FindControl("txt_total"), TextBox)
                If CDbl(txt_total.Text()) <> 0 Then
                    txt_porcentaje = CType(row.FindControl("txt_cliente"), TextBox)
                    txt_valor = CType(row.FindControl("txt_clienteValor"), TextBox)
                    If Not txt_valor Is Nothing And Not txt_porcentaje Is Nothing Then
                        txt_valor.Text = (CDbl(txt_porcentaje.Text()) / 100 * CDbl(txt_total.Text())).ToString
                    End If
                    txt_porcentaje = CType(row.FindControl("txt_proveedor"), TextBox)
                    txt_valor = CType(row.FindControl("txt_proveedorValor"), TextBox)
                    If Not txt_valor Is Nothing And Not txt_porcentaje Is Nothing Then
                        txt_valor.Text = (CDbl(txt_porcentaje.Text()) / 100 * CDbl(txt_total.Text())).ToString
                    End If
                    txt_porcentaje = CType(row.FindControl("txt_otro"), TextBox)
                    txt_valor = CType(row.FindControl("txt_otroValor"), TextBox)
                    If Not txt_valor Is Nothing And Not txt_porcentaje Is Nothing Then
                        txt_valor.Text = (CDbl(txt_porcentaje.Text()) / 100 * CDbl(txt_total.Text())).ToString
                    End If
                End If
            Next
        Else
            s_actualizaritemsValor()
        End If
        Return True
    End Function
    ''' <summary>
    ''' Switching between percentage and value rebinds the grid from stored data, so unsaved edits
    ''' are dropped. The boxes for the new mode are then enabled, and rows without a catalog are
    ''' locked again.
    ''' </summary>
    Protected Sub rbl_porcentajeOrValor_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbl_porcentajeOrValor.SelectedIndexChanged
        If rbl_totales.SelectedIndex() = 1 Then
            s_cargarItemsTotal()
            grd_porcentaje.DataSource = m_dtt_items
            grd_porcentaje.DataBind()
        Else
            s_cargarItemsXItems()
            grd_porcentaje.DataSource = m_dtt_items
            grd_porcentaje.DataBind()
        End If
        Me.s_cambiar_porcentajeOrValor()
        s_inhabilitarCategorias()
    End Sub

    ''' <summary>
    ''' Hace visible el check de salariominimo 
    ''' </summary>
    Public Sub s_visibleSalariominimo(ByVal p_bol_valor As Boolean)
        ' Only the client's minimum-wage box is shown or hidden here. The other parties' boxes are
        ' left as they are.
        For Each row As GridViewRow In grd_porcentaje.Rows
            Dim txt_clienteSalariominimo As TextBox = CType(row.FindControl("txt_clienteSalariominimo"), TextBox)
            txt_clienteSalariominimo.Visible = p_bol_valor
        Next
    End Sub

    ''' <summary>
    ''' Cambia el valor de cada fila dependiendo si es porcentaje o valor.
    ''' </summary>
    Public Sub s_cambiar_porcentajeOrValor()
        ' Percentage mode enables the three percentage boxes and disables the value and
        ' minimum-wage boxes. Value mode does the reverse. A missing control is skipped through
        ' the Nothing checks.
        If Me.rbl_porcentajeOrValor.SelectedIndex() = 0 Then
            For Each row As GridViewRow In grd_porcentaje.Rows
                Dim txt_box As TextBox
                txt_box = CType(row.FindControl("txt_cliente"), TextBox)
                If Not txt_box Is Nothing Then
                    txt_box.Enabled = True
                End If
                txt_box = CType(row.FindControl("txt_clienteValor"), TextBox)
                If Not txt_box Is Nothing Then
                    txt_box.Enabled = False
                End If
                txt_box = CType(row.FindControl("txt_clienteSalariominimo"), TextBox)
                If Not txt_box Is Nothing Then
                    txt_box.Enabled = False
                End If
                txt_box = CType(row.FindControl("txt_proveedor"), TextBox)
                If Not txt_box Is Nothing Then
                    txt_box.Enabled = True
                End If
                txt_box = CType(row.FindControl("txt_proveedorValor"), TextBox)
                If Not txt_box Is Nothing Then
                    txt_box.Enabled = False
                End If
                txt_box = CType(row.FindControl("txt_proveedorSalariominimo"), TextBox)
                If Not txt_box Is Nothing Then
                    txt_box.Enabled = False
                End If

                txt_box = CType(row.FindControl("txt_otro"), TextBox)
                If Not txt_box Is Nothing Then
                    txt_box.Enabled = True
                End If
                txt_box = CType(row.FindControl("txt_otroValor"), TextBox)
                If Not txt_box Is Nothing Then
                    txt_box.Enabled = False
                End If
                txt_box = CType(row.FindControl("txt_otroSalariominimo"), TextBox)
                If Not txt_box Is Nothing Then
                    txt_box.Enabled = False
                End If
            Next
        Else
            For Each row As GridViewRow In grd_porcentaje.Rows
                Dim txt_box As TextBox

                txt_box = CType(row.FindControl("txt_cliente"), TextBox)
                If Not txt_box Is Nothing Then
                    txt_box.Enabled = False
                End If
                txt_box = CType(row.FindControl("txt_clienteValor"), TextBox)
                If Not txt_box Is Nothing Then
                    txt_box.Enabled = True
                End If
                txt_box = CType(row.FindControl("txt_clienteSalariominimo"), TextBox)
                If Not txt_box Is Nothing Then
                    txt_box.Enabled = True
                End If


                txt_box = CType(row.FindControl("txt_proveedor"), TextBox)
                If Not txt_box Is Nothing Then
                    txt_box.Enabled = False
                End If
                txt_box = CType(row.FindControl("txt_proveedorValor"), TextBox)
                If Not txt_box Is Nothing Then
                    txt_box.Enabled = True
                End If
                txt_box = CType(row.FindControl("txt_proveedorSalariominimo"), TextBox)
                If Not txt_box Is Nothing Then
                    txt_box.Enabled = True
                End If

                txt_box = CType(row.FindControl("txt_otro"), TextBox)
                If Not txt_box Is Nothing Then
                    txt_box.Enabled = False
                End If
                txt_box = CType(row.FindControl("txt_otroValor"), TextBox)
                If Not txt_box Is Nothing Then
                    txt_box.Enabled = True
                End If
                txt_box = CType(row.FindControl("txt_otroSalariominimo"), TextBox)
                If Not txt_box Is Nothing Then
                    txt_box.Enabled = True
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Switching between the per-item and totals views rebuilds the grid from stored data. Only the
    ''' totals view turns the client minimum-wage box on.
    ''' </summary>
    Protected Sub rbl_totales_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbl_totales.SelectedIndexChanged
        If rbl_totales.SelectedIndex() = 1 Then
            s_cargarItemsTotal()
            grd_porcentaje.DataSource = m_dtt_items
            grd_porcentaje.DataBind()
            Me.s_visibleSalariominimo(True)
        Else
            s_cargarItemsXItems()
            grd_porcentaje.DataSource = m_dtt_items
            grd_porcentaje.DataBind()
        End If
        Me.s_cambiar_porcentajeOrValor()
        s_inhabilitarCategorias()
    End Sub

    ''' <summary>
    ''' Sums as Decimal, so decimal inputs such as 33.3+33.3+33.4 give exactly 100. An empty grid
    ''' sums to 0 and fails, and an empty or non-numeric box makes CDec throw.
    ''' </summary>
    Private Function f_bol_verificarSumaCentrocosto() As Boolean
        Dim dec_total As Decimal

        For Each row As GridViewRow In grd_centroCosto.Rows


            Dim txt_porcentaje As TextBox = CType(row.FindControl("txt_porcentaje"), TextBox)
            dec_total += CDec(txt_porcentaje.Text)
        Next
        If dec_total <> 100 Then
            Return False

        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Sets the radio options and grid headers from resource files. The headers are addressed by
    ''' column index 6 and 5, so reordering the grid's columns changes which columns get these
    ''' texts.
    ''' </summary>
    Private Sub s_inicializarControlesquienPaga()
        rbl_totales.Items(0).Text = f_str_textoDesdeArchivoRecurso("res_etiquetas_doc", "quienPaga_ItemXItem")
        rbl_totales.Items(1).Text = f_str_textoDesdeArchivoRecurso("res_etiquetas_doc", "quienPaga_totales")
        rbl_porcentajeOrValor.Items(0).Text = f_str_textoDesdeArchivoRecurso("res_etiquetas_doc", "quienPaga_Porcentaje")
        rbl_porcentajeOrValor.Items(1).Text = f_str_textoDesdeArchivoRecurso("res_etiquetas_doc", "quienPaga_valor")
        lbl_salariominimo.Text = f_str_textoDesdeArchivoRecurso("res_etiquetas_gen", "salariominimo")
        grd_porcentaje.Columns(6).HeaderText = f_str_textoDesdeArchivoRecurso("res_nombreColumna", "doc_itemdocumento_totalcalculado")
        grd_porcentaje.Columns(5).HeaderText = f_str_textoDesdeArchivoRecurso("res_nombreColumna", "doc_itemdocumento_diferencia")
        Panel2.GroupingText = f_str_textoDesdeArchivoRecurso("res_etiquetas", "configuracion")
    End Sub

    ''' <summary>
    ''' Deactivates the link instead of deleting it. The reload then drops it from the grid, which
    ''' lists only active links, and the search offers the center again. Adding the same center
    ''' later reactivates this record.
    ''' </summary>
    Private Sub s_removerCentroCosto(ByVal p_int_idOT_centro As Integer)
        Dim obj_doc_ot_centro = New doc_documento_ot_centroCosto(p_int_idOT_centro, f_int_usuarioActual())
        obj_doc_ot_centro.a_bol_active = False
        lbl_mensajeCentro.Text = obj_doc_ot_centro.f_strActivar(Nothing)
        s_cargarPagina()
    End Sub

    ''' <summary>
    ''' The dropdown's SelectedValue string is converted implicitly to the Integer column number.
    ''' </summary>
    Protected Sub bti_autocompletar_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles bti_autocompletar.Click
        s_autocompletarColumnaSeleccionada(drp_columna.SelectedValue)
    End Sub


    ''' <summary>
    ''' Fills the chosen column with whatever makes the row add up to 100, or to the row total in
    ''' value mode. Column 1 is cliente, 2 is proveedor and 3 is otro. For example, proveedor 30 and
    ''' otro 20 in percentage mode give cliente 50. Any other number changes nothing, and nothing is
    ''' saved until the save button.
    ''' </summary>
    Private Sub s_autocompletarColumnaSeleccionada(ByVal p_int_columna As Integer)
        Dim bol_porcentaje As Boolean = Me.rbl_porcentajeOrValor.SelectedIndex() = 0
        For Each row As GridViewRow In grd_porcentaje.Rows
            Dim txt_total As TextBox = CType(row.FindControl("txt_total"), TextBox)
            Dim txt_cliente As TextBox = CType(row.FindControl("txt_cliente" & IIf(bol_porcentaje, "", "Valor")), TextBox)
            Dim txt_proveedor As TextBox = CType(row.FindControl("txt_proveedor" & IIf(bol_porcentaje, "", "Valor")), TextBox)
            Dim txt_otro As TextBox = CType(row.FindControl("txt_otro" & IIf(bol_porcentaje, "", "Valor")), TextBox)
            If p_int_columna = 1 Then
                ' IIf returns an Object, so the subtraction is done late-bound. The result is
                ' converted to text for the box.
                txt_cliente.Text = IIf(bol_porcentaje, 100.0, CDbl(txt_total.Text())) - (CDbl(txt_proveedor.Text) + CDbl(txt_otro.Text))
            End If
            If p_int_columna = 2 Then
                txt_proveedor.Text = IIf(bol_porcentaje, 100.0, CDbl(txt_total.Text())) - (CDbl(txt_cliente.Text) + CDbl(txt_otro.Text))
            End If
            If p_int_columna = 3 Then
                txt_otro.Text = IIf(bol_porcentaje, 100.0, CDbl(txt_total.Text())) - (CDbl(txt_proveedor.Text) + CDbl(txt_cliente.Text))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads "d" from the query, not from ViewState. It asks the flow configuration, by subtype and
    ''' state, whether items and activity items follow executed or planned totals. The EJE variants
    ''' map to "Ejecutado" and the PLA variants to "Planeado".
    ''' </summary>
    Private Sub s_establecerReglasFlujoDocumento(ByVal p_int_idDocumento As Integer)
        If CDbl(Request.QueryString("d")) > 0 Then


            Dim obj_doc As doc_documento = New doc_documento(CInt(Request.QueryString("d")), -1)
            Dim str_ParametroRegla As String = Aplicacion.f_str_parametroGeneral(enu_config.idGuardarItemsEnFlujosDocumentos.ToString, "ots", web.f_str_empresaActual("gen_config"))
            Dim int_regla As enu_replicarItems = Documento.f_int_validaReplicarItemsEnFlujoDocumento(obj_doc.a_int_id_subtipoDocumento, obj_doc.a_int_id_estadoTipoDocumento, str_ParametroRegla, web.f_str_empresaActual("doc_flujodocumento"))
            Dim int_reglaActividades As enu_replicarItems = Documento.f_int_validaReplicarItemsActividadesEnFlujoDocumento(obj_doc.a_int_id_subtipoDocumento, obj_doc.a_int_id_estadoTipoDocumento, str_ParametroRegla, web.f_str_empresaActual("doc_flujodocumento"))


            If int_reglaActividades = samm_logica.enu_replicarItems.O_EJE Or int_reglaActividades = samm_logica.enu_replicarItems.Y_EJE Then
                Me.m_str_reglaFlujoDocActividades = "Ejecutado"
            ElseIf int_reglaActividades = samm_logica.enu_replicarItems.O_PLA Or int_reglaActividades = samm_logica.enu_replicarItems.Y_PLA Then
                Me.m_str_reglaFlujoDocActividades = "Planeado"
            End If
            If int_regla = samm_logica.enu_replicarItems.O_EJE Or int_regla = samm_logica.enu_replicarItems.Y_EJE Then
                Me.m_str_reglaFlujoDoc = "Ejecutado"
            ElseIf int_regla = samm_logica.enu_replicarItems.O_PLA Or int_regla = samm_logica.enu_replicarItems.Y_PLA Then
                Me.m_str_reglaFlujoDoc = "Planeado"
            End If
            ' The condition is true exactly when at least one of the two rules is still empty. For
            ' example, items "Planeado" with the activity rule unset makes the page read-only:
            ' both rules become "Ejecutado", a message is shown, and every save control is
            ' disabled.
            If (m_str_reglaFlujoDoc = "" And m_str_reglaFlujoDocActividades = "") Or ((m_str_reglaFlujoDoc = "" Or m_str_reglaFlujoDocActividades = "") And Not (Not m_str_reglaFlujoDoc = "" And Not m_str_reglaFlujoDocActividades = "")) Then
                m_str_reglaFlujoDoc = "Ejecutado"
                m_str_reglaFlujoDocActividades = "Ejecutado"
                Me.lbl_flujoDoc.Text = f_str_textoDesdeArchivoRecurso("res_mensajes", "estadoNoPermitidoGuardar")
                bti_guardarPorcentaje.Enabled = False
                bti_guardarCentroCosto.Enabled = False
                bti_autocompletar.Enabled = False
                bus_centroCosto.a_bol_deshabilitar = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Copies the parent's three percentages to every child in m_dtt_items, found by itemPadre, and
    ''' saves each one. It recurses so the whole subtree is covered. Every visited id is recorded so
    ''' s_guardarItemXItem skips those rows afterwards. m_dtt_items must be the per-item table.
    ''' </summary>
    Private Sub s_actualizarHijos(ByRef p_obj_item As doc_itemDocumento)
        Dim dv_items As DataView = New DataView(m_dtt_items)
        dv_items.RowFilter = "itemPadre=" & p_obj_item.a_int_id
        m_intV_idItemsActualizados.Add(p_obj_item.a_int_id)
        Dim obj_item As doc_itemDocumento
        For Each dr_row As DataRow In dv_items.ToTable().Rows
            obj_item = New doc_itemDocumento(dr_row("id"), f_int_usuarioActual)
            obj_item.a_dbl_porcentajeCliente = p_obj_item.a_dbl_porcentajeCliente
            obj_item.a_dbl_porcentajeDistribuidor = p_obj_item.a_dbl_porcentajeDistribuidor
            obj_item.a_dbl_porcentajeFabricante = p_obj_item.a_dbl_porcentajeFabricante
            lbl_errorSuma.Text &= obj_item.f_strActualizar(Nothing)
            s_actualizarHijos(obj_item)
        Next


    End Sub

    ''' <summary>
    ''' For every item with children, replaces its percentages with the children's percentages
    ''' weighted by planned totals. Each item is then forced to add up to 100 and saved, including
    ''' items without children.
    ''' </summary>
    Public Sub s_actualizarcategorasPorcentaje()
        Dim obj_item As doc_itemDocumento = Nothing
        Dim dtt_items As DataTable = doc_itemDocumento.f_dttdoc_itemDocumentos("id_documento=" & a_int_idDocumento, "id_itemdocumento_superior asc", "id,id_itemdocumento_superior,id_catalogo,totalEjecutado,totalPlaneado,porcentajeCliente,porcentajeDistribuidor,porcentajeFabricante", f_str_empresaActual("doc_itemDocumento"))
        If dtt_items.Rows.Count > 0 Then


            For Each dr_item As DataRow In dtt_items.Rows
                obj_item = New doc_itemDocumento(dr_item("id"), f_int_usuarioActual())
                ' The table's DefaultView is shared across iterations. Its filter is reassigned
                ' each time and read through ToTable copies, while the outer loop walks the
                ' table's Rows.
                Dim dv_hijos As DataView = dtt_items.DefaultView

                dv_hijos.RowStateFilter = DataViewRowState.CurrentRows
                dv_hijos.RowFilter = "id_itemdocumento_superior='" & obj_item.a_int_id & "'"
                If dv_hijos.ToTable().Rows.Count > 0 Then
                    obj_item.a_dbl_porcentajeCliente = 0
                    obj_item.a_dbl_porcentajeDistribuidor = 0
                    obj_item.a_dbl_porcentajeFabricante = 0
                    For Each dr_hijo As DataRow In dv_hijos.ToTable().Rows


                        ' Each child contributes totalPlaneado times percentage divided by the
                        ' parent's totalPlaneado, formatted to one decimal with FormatCurrency.
                        ' For example, a parent planned at 1000 with children planned at 600
                        ' (cliente 50) and 400 (cliente 100) gives cliente 30+40=70.
                        obj_item.a_dbl_porcentajeCliente = obj_item.a_dbl_porcentajeCliente + FormatCurrency(IIf(CDbl(dr_hijo("porcentajeCliente")) > 0 And obj_item.a_dbl_totalPlaneado <> 0, ((dr_hijo("totalPlaneado") * (CDbl(dr_hijo("porcentajeCliente")) / 100)) * 100) / obj_item.a_dbl_totalPlaneado, 0), 1, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
                        obj_item.a_dbl_porcentajeDistribuidor = obj_item.a_dbl_porcentajeDistribuidor + FormatCurrency(IIf(CDbl(dr_hijo("porcentajeDistribuidor")) > 0 And obj_item.a_dbl_totalPlaneado <> 0, ((dr_hijo("totalPlaneado") * (CDbl(dr_hijo("porcentajeDistribuidor")) / 100)) * 100) / obj_item.a_dbl_totalPlaneado, 0), 1, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
                        obj_item.a_dbl_porcentajeFabricante = obj_item.a_dbl_porcentajeFabricante + FormatCurrency(IIf(CDbl(dr_hijo("porcentajeFabricante")) > 0 And obj_item.a_dbl_totalPlaneado <> 0, ((dr_hijo("totalPlaneado") * (CDbl(dr_hijo("porcentajeFabricante")) / 100)) * 100) / obj_item.a_dbl_totalPlaneado, 0), 1, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)

                    Next
                End If
                dv_hijos = Nothing
                ' When the sum is above 100, the excess comes off the first positive party in the
                ' order cliente, distribuidor, fabricante. When it is below 100, the shortfall
                ' goes to fabricante. For example, an item with 0/0/0 ends as fabricante 100.
                If obj_item.a_dbl_porcentajeCliente + obj_item.a_dbl_porcentajeDistribuidor + obj_item.a_dbl_porcentajeFabricante <> 100 Then
                    If obj_item.a_dbl_porcentajeCliente + obj_item.a_dbl_porcentajeDistribuidor + obj_item.a_dbl_porcentajeFabricante > 100 Then
                        If obj_item.a_dbl_porcentajeCliente > 0 Then
                            obj_item.a_dbl_porcentajeCliente = obj_item.a_dbl_porcentajeCliente - (obj_item.a_dbl_porcentajeCliente + obj_item.a_dbl_porcentajeDistribuidor + obj_item.a_dbl_porcentajeFabricante - 100)
                        ElseIf obj_item.a_dbl_porcentajeDistribuidor > 0 Then
                            obj_item.a_dbl_porcentajeDistribuidor = obj_item.a_dbl_porcentajeDistribuidor - (obj_item.a_dbl_porcentajeCliente + obj_item.a_dbl_porcentajeDistribuidor + obj_item.a_dbl_porcentajeFabricante - 100)
                        ElseIf obj_item.a_dbl_porcentajeFabricante > 0 Then
                            obj_item.a_dbl_porcentajeFabricante = obj_item.a_dbl_porcentajeFabricante - (obj_item.a_dbl_porcentajeCliente + obj_item.a_dbl_porcentajeDistribuidor + obj_item.a_dbl_porcentajeFabricante - 100)
                        End If
                    Else
                        obj_item.a_dbl_porcentajeFabricante = obj_item.a_dbl_porcentajeFabricante + (100 - (obj_item.a_dbl_porcentajeCliente + obj_item.a_dbl_porcentajeDistribuidor + obj_item.a_dbl_porcentajeFabricante))
                    End If

                End If
                lbl_errorSuma.Text &= obj_item.f_strActualizar(Nothing)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Reads the grid's value boxes into a table. If any row is checked, each checked row's values
    ''' are split equally among its direct children. Otherwise each row's values are added into its
    ''' parent row. The results are then written back to the grid's value boxes.
    ''' </summary>
    Public Sub s_actualizaritemsValor()
        Dim dt_items As New DataTable
        Dim arr_items As ArrayList
        dt_items.Columns.Add("id_item")
        dt_items.Columns.Add("id_itemPadre")
        dt_items.Columns.Add("valorCliente")
        dt_items.Columns.Add("valorDistribuidor")
        dt_items.Columns.Add("valorOtro")
        dt_items.Columns.Add("porCliente")
        dt_items.Columns.Add("porDistribuidor")
        dt_items.Columns.Add("porOtro")
        dt_items.Columns.Add("total")
        dt_items.Columns.Add("seleccionado")
        arr_items = New ArrayList
        Dim lbl_id As Label = Nothing
        Dim txt_valor As TextBox = Nothing
        Dim chb_habilitar As CheckBox = Nothing
        Dim dbl_total As Double = 0
        For Each row As GridViewRow In grd_porcentaje.Rows
            ' Each grid row is copied into a new row, addressed as the last row of the table. All
            ' columns are untyped, so they hold strings.
            dt_items.Rows.Add(dt_items.NewRow)
            lbl_id = CType(row.FindControl("lbl_id_item"), Label)
            dt_items.Rows(dt_items.Rows.Count - 1)("id_item") = lbl_id.Text
            lbl_id = CType(row.FindControl("lbl_id_itemPadre"), Label)
            dt_items.Rows(dt_items.Rows.Count - 1)("id_itemPadre") = lbl_id.Text
            txt_valor = CType(row.FindControl("txt_clienteValor"), TextBox)
            dt_items.Rows(dt_items.Rows.Count - 1)("valorCliente") = txt_valor.Text
            txt_valor = CType(row.FindControl("txt_proveedorValor"), TextBox)
            dt_items.Rows(dt_items.Rows.Count - 1)("valorDistribuidor") = txt_valor.Text
            txt_valor = CType(row.FindControl("txt_otroValor"), TextBox)
            dt_items.Rows(dt_items.Rows.Count - 1)("valorOtro") = txt_valor.Text
            txt_valor = CType(row.FindControl("txt_total"), TextBox)
            dt_items.Rows(dt_items.Rows.Count - 1)("total") = txt_valor.Text
            chb_habilitar = CType(row.FindControl("chb_habilitar"), CheckBox)
            dt_items.Rows(dt_items.Rows.Count - 1)("seleccionado") = chb_habilitar.Checked

        Next

        Dim dv_temporal As DataView = New DataView(dt_items)
        dv_temporal.RowStateFilter = DataViewRowState.CurrentRows
        ' The comparison against 'true' matches the string form of the Boolean stored from the
        ' checkbox.
        dv_temporal.RowFilter = "seleccionado='true'"

        If dv_temporal.ToTable().Rows.Count > 0 Then
            ' The loop walks a snapshot of the checked rows taken before the filter is reused for
            ' children inside the loop.
            For Each dr_itemSeleccionado As DataRow In dv_temporal.ToTable().Rows
                ' The filter now selects the direct children of the checked row, whether checked
                ' or not. Its row count is the divisor used below.
                dv_temporal.RowFilter = "id_itemPadre='" & dr_itemSeleccionado("id_item") & "'"
                If dv_temporal.ToTable().Rows.Count > 0 Then
                    For Each dr_item As DataRow In dt_items.Rows
                        If dr_item("id_itemPadre") = dr_itemSeleccionado("id_item") Then
                            ' CInt rounds the parent's value to a whole number before dividing.
                            ' For example, a checked parent with cliente 900 and three children
                            ' gives each child 300.
                            dr_item("valorCliente") = (CInt(dr_itemSeleccionado("valorCliente")) / dv_temporal.ToTable().Rows.Count)
                            dr_item("valorDistribuidor") = (CInt(dr_itemSeleccionado("valorDistribuidor")) / dv_temporal.ToTable().Rows.Count)
                            dr_item("valorOtro") = (CInt(dr_itemSeleccionado("valorOtro")) / dv_temporal.ToTable().Rows.Count)
                            dt_items.AcceptChanges()
                        End If
                    Next
                End If

            Next
        Else
            dv_temporal.RowFilter = ""
            ' The parent ids are stored as text, so this sort orders them as strings, not numbers.
            dv_temporal.Sort = "id_itemPadre desc"
            dt_items = dv_temporal.ToTable()
            dt_items.PrimaryKey = New DataColumn() {dt_items.Columns("id_item")}
            For Each dr_item As DataRow In dt_items.Rows

                ' Each row is added into its parent at most once. The parent's own current value
                ' is kept and increased: a parent at 50 with children at 100 and 200 ends at 350.
                If Not arr_items.Contains(dr_item("id_item")) Then

                    For Each dr_principal As DataRow In dt_items.Rows
                        If dr_principal("id_item") = dr_item("id_itemPadre") Then
                            dr_principal("valorCliente") = CInt(dr_principal("valorCliente")) + CInt(dr_item("valorCliente"))
                            dr_principal("valorDistribuidor") = CInt(dr_principal("valorDistribuidor")) + CInt(dr_item("valorDistribuidor"))
                            dr_principal("valorOtro") = CInt(dr_principal("valorOtro")) + CInt(dr_item("valorOtro"))
                            dt_items.AcceptChanges()
                        End If
                    Next
                    arr_items.Add(dr_item("id_item"))
                End If


            Next
        End If

        dv_temporal = Nothing
        ' Writes the computed values back to each grid row, matched by item id. Rows with no match
        ' keep their text. The DefaultView's filter is reassigned on every pass.
        For Each row As GridViewRow In grd_porcentaje.Rows
            Dim dv_Items As DataView = dt_items.DefaultView
            dv_Items.RowStateFilter = DataViewRowState.CurrentRows
            lbl_id = CType(row.FindControl("lbl_id_item"), Label)
            dv_Items.RowFilter = "id_item='" & lbl_id.Text & "'"
            If dv_Items.ToTable().Rows.Count > 0 Then
                txt_valor = CType(row.FindControl("txt_clienteValor"), TextBox)
                txt_valor.Text = dv_Items.ToTable().Rows(0)("valorCliente")
                txt_valor = CType(row.FindControl("txt_proveedorValor"), TextBox)
                txt_valor.Text = dv_Items.ToTable().Rows(0)("valorDistribuidor")
                txt_valor = CType(row.FindControl("txt_otroValor"), TextBox)
                txt_valor.Text = dv_Items.ToTable().Rows(0)("valorOtro")
            End If
            dv_Items = Nothing
        Next
    End Sub

End Class
