''' <summary>
''' Cada trabajo de doc_quienPaga.aspx, hecho en la pagina como lo hace un usuario, sobre una base de datos nueva.
''' </summary>
Public Class QuienPagaTests
    Implements IClassFixture(Of Servidor)

    ''' <summary>
    ''' The posted name of the dropdown inside bus_centroCosto. Sending it as __EVENTTARGET together
    ''' with a value acts like picking a centre in the list.
    ''' </summary>
    Private Const Busqueda As String = "bus_centroCosto$drp_resultados"

    ''' <summary>
    ''' xUnit builds the class again for each test while the Servidor fixture is shared, so every
    ''' test starts on a fresh database loaded from samm.sql.
    ''' </summary>
    Public Sub New(ByVal p_srv As Servidor)
        Servidor.Reiniciar()
    End Sub

    ''' <summary>
    ''' The centre names in the grid, in page order, taken from the text after each hidden id span.
    ''' The quote right after _lbl_id keeps _lbl_id_item spans out.
    ''' </summary>
    Private Shared Function Centros(ByVal p As Pagina) As String()
        Return Regex.Matches(p.Html, "_lbl_id"" style=""display:none"">\d+</span>\s*([^<]*?)\s*</td>").Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    ''' <summary>
    ''' Only options with a numeric value are counted, so the blank first item of the search list is
    ''' left out.
    ''' </summary>
    Private Shared Function Ofrecidos(ByVal p As Pagina) As String()
        Dim str_select As String = Regex.Match(p.Html, "<select name=""bus_centroCosto.*?</select>", RegexOptions.Singleline).Value
        Return Regex.Matches(str_select, "<option value=""\d+"">([^<]*)<").Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    ''' <summary>
    ''' Gives the row as "cliente/proveedor/otro" from its three percent boxes, for example
    ''' "50/30/20".
    ''' </summary>
    Private Shared Function Porcentajes(ByVal p As Pagina, ByVal p_int_fila As Integer) As String
        Return p.Valor(p_int_fila, "txt_cliente") & "/" & p.Valor(p_int_fila, "txt_proveedor") & "/" & p.Valor(p_int_fila, "txt_otro")
    End Function

    <Fact>
    Public Sub Abrir_una_ot_muestra_su_informacion_sus_centros_y_sus_items()
        Dim p As New Pagina("?d=1")
        Assert.Contains("<td class='estado_documento_etiqueta'>En ejecución</td>", p.Html)
        Assert.Contains("background-color:#33CC66'><img alt='' src='../../images/interfaz/spacer.gif' style='height:10px'/></td>", p.Html)
        Assert.Contains("Motivo:<span class='estado_documento_texto'>&nbsp;Garantía de fábrica", p.Html)
        Assert.Contains("href='doc_documento_ot.aspx?id=1'>OT - 101</a>", p.Html)
        Assert.Contains(">Mantenimiento de frenos y aceite<", p.Html)
        Assert.Contains(">Transportes del Valle S.A.<", p.Html)
        Assert.Contains("href=""doc_itemDocumento.aspx?d=1"">itemDocumento</a> | <a class=""tab"" href=""doc_incentivos.aspx?d=1"">incentivos</a> | <span class='tab_activo'>quienPaga</span>", p.Html)
        Assert.Equal("1300000", p.Campos("txt_salariominimo"))
        Assert.Equal({"Taller", "Administración"}, Centros(p))
        Assert.Equal({"Flota", "Ventas"}, Ofrecidos(p))

        ' Row 0 has an enabling checkbox and starts with its boxes disabled. Row 1 has no
        ' checkbox, and its boxes are open.
        Assert.Equal(7, p.Filas())
        Assert.Equal("javascript:s_habilitarTXT('grd_porcentaje_ctl02_chb_habilitar','1','grd_porcentaje_ctl02',7,0);", Pagina.Atributo(p.Caja(0, "chb_habilitar"), "onclick"))
        Assert.Contains("disabled=", p.Caja(0, "txt_cliente"))
        Assert.Null(p.Caja(1, "chb_habilitar"))
        Assert.DoesNotContain("disabled=", p.Caja(1, "txt_cliente"))
        Assert.Equal(String.Concat(Enumerable.Repeat("&nbsp;", 8)), p.Texto("grd_porcentaje_ctl03_lbl_espacios"))
        ' Categorias y repuestos con el total ejecutado; actividades con el planeado.
        Assert.Equal({"250000", "120000", "180000", "200000", "120000", "80000", "110000"}, Enumerable.Range(0, 7).Select(Function(i) p.Valor(i, "txt_total")))
        ' A row whose percentages add up to exactly 100 shows a difference of "0 %".
        Assert.Equal("0 %", p.Texto("grd_porcentaje_ctl03_lbl_diferencia"))
    End Sub

    <Fact>
    Public Sub Una_ot_con_totales_guardados_abre_en_la_vista_de_totales()
        Dim p As New Pagina("?d=2")
        ' The saved totals make the page open with the radio list on 1, showing a single row.
        Assert.Equal("1", p.Campos("rbl_totales"))
        Assert.Equal(1, p.Filas())
        Assert.Contains("Totales", p.Html)
        Assert.Equal("50/30/20", Porcentajes(p, 0))
        Assert.Equal("380000", p.Valor(0, "txt_total"))
        Assert.NotNull(p.Caja(0, "txt_clienteSalariominimo"))
    End Sub

    <Fact>
    Public Sub Un_estado_que_el_flujo_no_permite_no_deja_guardar()
        ' The three buttons and the search dropdown are the controls that document 3's state must
        ' disable and document 1's state must leave enabled.
        Dim strV_controles() As String = {"bti_guardarPorcentaje", "bti_guardarCentroCosto", "bti_autocompletar", Busqueda}
        Dim p As New Pagina("?d=3")
        Assert.Equal("El estado del documento no permite guardar.", p.Texto("lbl_flujoDoc"))
        Assert.All(strV_controles, Sub(c) Assert.Contains("disabled=", p.Etiqueta(c)))
        p = New Pagina("?d=1")
        Assert.Equal("", p.Texto("lbl_flujoDoc"))
        Assert.All(strV_controles, Sub(c) Assert.DoesNotContain("disabled=", p.Etiqueta(c)))
    End Sub

    <Fact>
    Public Sub Sin_documento_la_pagina_abre_vacia()
        ' With no query string there is no document, so neither grid has rows.
        Dim p As New Pagina("")
        Assert.Equal(0, p.Filas())
        Assert.Empty(Centros(p))
    End Sub

    <Fact>
    Public Sub Agregar_un_centro_nuevo_lo_inserta_con_cero()
        Dim p As New Pagina("?d=1")
        ' Picking centre 5 inserts a new row, id 4, with porcentaje 0 and active 1. The centre
        ' then leaves the offered list, and the dropdown returns to its blank item.
        p.Enviar(Busqueda, Busqueda, "5")
        Assert.Equal({"Taller", "Administración", "Flota"}, Centros(p))
        Assert.Equal({"Ventas"}, Ofrecidos(p))
        Assert.Equal("", p.Campos(Busqueda))
        Assert.Equal("", p.Texto("lbl_mensajeCentro"))
        Assert.Equal("1|5|Flota|0.0|1", Servidor.Consultar("select [id_documento.ot], id_centroCosto, [documento.ot_centroCosto], porcentaje, active from [doc_documento.ot_centroCosto] where id=4"))
    End Sub

    <Fact>
    Public Sub Agregar_un_centro_quitado_antes_lo_activa_de_nuevo()
        Dim p As New Pagina("?d=1")
        ' Centre 3 already has an inactive row, so it is activated again instead of inserted, and
        ' the row count stays at 3.
        p.Enviar(Busqueda, Busqueda, "3")
        Assert.Equal({"Taller", "Administración", "Ventas"}, Centros(p))
        Assert.Contains("_lbl_id"" style=""display:none"">3</span>", p.Html)
        Assert.Equal("3", Servidor.Consultar("select count(*) from [doc_documento.ot_centroCosto]"))
    End Sub

    <Fact>
    Public Sub Un_error_de_la_base_al_agregar_o_guardar_centros_se_muestra()
        ' The triggers abort every insert and update on the centre table with 'sin permiso', so
        ' both the add and a valid 70/30 save must show the database message.
        Servidor.Reiniciar("create trigger t before insert on [doc_documento.ot_centroCosto] begin select raise(abort, 'sin permiso'); end;" &
                           "create trigger u before update on [doc_documento.ot_centroCosto] begin select raise(abort, 'sin permiso'); end;")
        Dim p As New Pagina("?d=1")
        p.Enviar(Busqueda, Busqueda, "5")
        Assert.Contains("sin permiso", p.Texto("lbl_mensajeCentro"))
        Assert.Equal({"Taller", "Administración"}, Centros(p))
        p = New Pagina("?d=1")
        ' A target ending in "." posts as a click on that image button, with x and y coordinates.
        p.Enviar("bti_guardarCentroCosto.", "grd_centroCosto$ctl02$txt_porcentaje", "70", "grd_centroCosto$ctl03$txt_porcentaje", "30")
        Assert.Contains("sin permiso", p.Texto("lbl_mensajeCentro"))
    End Sub

    <Fact>
    Public Sub Quitar_un_centro_lo_deja_inactivo_y_la_busqueda_lo_ofrece()
        Dim p As New Pagina("?d=1")
        ' Removing Taller leaves it inactive. The search then offers it among the others in name
        ' order, and the new page load shows the change was kept.
        p.Enviar("grd_centroCosto$ctl02$bti_eliminarCentroCosto.")
        Assert.Equal({"Administración"}, Centros(p))
        Assert.Equal({"Flota", "Taller", "Ventas"}, Ofrecidos(p))
        Assert.Equal({"Administración"}, Centros(New Pagina("?d=1")))
    End Sub

    <Fact>
    Public Sub Guardar_el_reparto_de_centros_exige_que_sume_cien()
        Dim p As New Pagina("?d=1")
        ' 70 + 20 = 90 is rejected, and the stored 40 is still there on reload. Only 70 + 30 is
        ' saved.
        p.Enviar("bti_guardarCentroCosto.", "grd_centroCosto$ctl02$txt_porcentaje", "70", "grd_centroCosto$ctl03$txt_porcentaje", "20")
        Assert.Equal("Los porcentajes de los centros de costo deben sumar 100.", p.Texto("lbl_errorSuma"))
        p = New Pagina("?d=1")
        Assert.Equal("40", p.Campos("grd_centroCosto$ctl03$txt_porcentaje"))
        p.Enviar("bti_guardarCentroCosto.", "grd_centroCosto$ctl02$txt_porcentaje", "70", "grd_centroCosto$ctl03$txt_porcentaje", "30")
        p = New Pagina("?d=1")
        Assert.Equal("70", p.Campos("grd_centroCosto$ctl02$txt_porcentaje"))
        Assert.Equal("30", p.Campos("grd_centroCosto$ctl03$txt_porcentaje"))
        ' Con decimales: 33.4 + 33.3 + 33.3 suma 100.
        Servidor.Reiniciar("update [doc_documento.ot_centroCosto] set active=1 where id=3;")
        p = New Pagina("?d=1")
        p.Enviar("bti_guardarCentroCosto.", "grd_centroCosto$ctl02$txt_porcentaje", "33.4", "grd_centroCosto$ctl03$txt_porcentaje", "33.3", "grd_centroCosto$ctl04$txt_porcentaje", "33.3")
        Assert.Equal("", p.Texto("lbl_errorSuma"))
        Assert.Equal("33.4|33.3|33.3", Servidor.Consultar("select group_concat(porcentaje, '|') from [doc_documento.ot_centroCosto]"))
    End Sub

    <Fact>
    Public Sub Cambiar_a_totales_suma_los_items_de_primer_nivel()
        Dim p As New Pagina("?d=1")
        ' Posting rbl_totales$1 with the value 1 acts like choosing the totals option on the radio
        ' list.
        p.Enviar("rbl_totales$1", "rbl_totales", "1")
        Assert.Equal(1, p.Filas())
        Assert.Equal("560000", p.Valor(0, "txt_total"))
        Assert.Contains("OT - 101</a>", p.Html)
        Assert.NotNull(p.Caja(0, "txt_clienteSalariominimo"))
        p.Enviar("rbl_totales$0", "rbl_totales", "0")
        Assert.Equal(7, p.Filas())
    End Sub

    <Fact>
    Public Sub Cambiar_a_valor_habilita_las_cajas_de_valor()
        Dim p As New Pagina("?d=1")
        ' In value mode the difference is shown as money, and row 1's cliente value is its full
        ' 120000 total. The value and minimum-salary boxes open while the percent boxes close;
        ' switching back reverses this.
        p.Enviar("rbl_porcentajeOrValor$1", "rbl_porcentajeOrValor", "1")
        Assert.Equal(" $  0", p.Texto("grd_porcentaje_ctl03_lbl_diferencia"))
        Assert.Equal("120000", p.Valor(1, "txt_clienteValor"))
        Assert.DoesNotContain("disabled=", p.Caja(1, "txt_proveedorValor"))
        Assert.DoesNotContain("disabled=", p.Caja(1, "txt_proveedorSalariominimo"))
        Assert.Contains("disabled=", p.Caja(1, "txt_proveedor"))
        p.Enviar("rbl_porcentajeOrValor$0", "rbl_porcentajeOrValor", "0")
        Assert.Equal("0 %", p.Texto("grd_porcentaje_ctl03_lbl_diferencia"))
        Assert.DoesNotContain("disabled=", p.Caja(1, "txt_proveedor"))
        Assert.Contains("disabled=", p.Caja(1, "txt_proveedorValor"))
    End Sub

    <Fact>
    Public Sub Autocompletar_deja_en_la_columna_lo_que_falta()
        Dim p As New Pagina("?d=1")
        ' Column 3 gets what is missing: 100 − 50 − 20.5 = 29.5. Row 2 is not touched. In value
        ' mode column 1 gets 120000 − 20000 = 100000.
        p.Enviar("bti_autocompletar.", "drp_columna", "3", Pagina.Fila(1) & "txt_cliente", "50", Pagina.Fila(1) & "txt_proveedor", "20.5")
        Assert.Equal("50/20.5/29.5", Porcentajes(p, 1))
        Assert.Equal("100/0/0", Porcentajes(p, 2))
        p.Enviar("rbl_porcentajeOrValor$1", "rbl_porcentajeOrValor", "1")
        p.Enviar("bti_autocompletar.", "drp_columna", "1", Pagina.Fila(1) & "txt_proveedorValor", "20000")
        Assert.Equal("100000", p.Valor(1, "txt_clienteValor"))
    End Sub

    <Fact>
    Public Sub Guardar_una_fila_que_no_suma_no_guarda_nada()
        Dim p As New Pagina("?d=1")
        ' 90/0/0 fails the check, so nothing is saved and a reload still shows 100/0/0.
        p.Enviar("bti_guardarPorcentaje.", Pagina.Fila(1) & "txt_cliente", "90")
        Assert.Contains("Cada fila debe sumar 100 % o su total.", p.Texto("lbl_errorSuma"))
        Assert.Equal("100/0/0", Porcentajes(New Pagina("?d=1"), 1))
    End Sub

    <Fact>
    Public Sub Guardar_totales_guarda_los_porcentajes_de_la_ot()
        Dim p As New Pagina("?d=1")
        p.Enviar("rbl_totales$1", "rbl_totales", "1")
        p.Enviar("bti_guardarPorcentaje.", Pagina.Fila(0) & "txt_cliente", "60", Pagina.Fila(0) & "txt_proveedor", "30", Pagina.Fila(0) & "txt_otro", "10")
        p = New Pagina("?d=1")
        Assert.Equal(1, p.Filas())
        Assert.Equal("60/30/10", Porcentajes(p, 0))
        p.Enviar("rbl_porcentajeOrValor$1", "rbl_porcentajeOrValor", "1")
        ' Of the 560000 total, 280000 + 280000 + 0 is saved as 50/50/0.
        p.Enviar("bti_guardarPorcentaje.", Pagina.Fila(0) & "txt_clienteValor", "280000", Pagina.Fila(0) & "txt_proveedorValor", "280000", Pagina.Fila(0) & "txt_otroValor", "0")
        Assert.Equal("50/50/0", Porcentajes(New Pagina("?d=1"), 0))
    End Sub

    <Fact>
    Public Sub Guardar_item_por_item_calcula_las_categorias_y_borra_los_totales()
        Dim p As New Pagina("?d=2")
        p.Enviar("rbl_totales$0", "rbl_totales", "0")
        ' Rows 2 and 3 are set to 0/0/100 and 0/100/0 in item view. Saving item by item also
        ' zeroes the order's own percentages.
        p.Enviar("bti_guardarPorcentaje.", Pagina.Fila(2) & "txt_cliente", "0", Pagina.Fila(2) & "txt_otro", "100", Pagina.Fila(3) & "txt_cliente", "0", Pagina.Fila(3) & "txt_proveedor", "100")
        p = New Pagina("?d=2")
        Assert.Equal(4, p.Filas())
        ' Repuestos: pastillas (160000 planeado) al cliente y filtro (100000) al otro.
        Assert.Equal({"61.5/0/38.5", "100/0/0", "0/0/100", "0/100/0"}, Enumerable.Range(0, 4).Select(Function(i) Porcentajes(p, i)))
        Assert.Equal("0.0|0.0|0.0|0", Servidor.Consultar("select porcentajeCliente, porcentajeDistribuidor, porcentajeFabricante, distribuyeCentros from [doc_documento.ot] where id=2"))
        ' Un hijo con decimales cuenta con sus decimales.
        p.Enviar("bti_guardarPorcentaje.", Pagina.Fila(1) & "txt_cliente", "20.5", Pagina.Fila(1) & "txt_proveedor", "79.5")
        ' The category weighs its children by total: 20.5% of 160000 is 32800, and 32800 / 260000
        ' is 12.6%. 127200 / 260000 is 48.9%, and the filtro's 38.5% stays.
        Assert.Equal("12.6/48.9/38.5", Porcentajes(New Pagina("?d=2"), 0))
    End Sub

    <Fact>
    Public Sub Guardar_valores_con_totales_en_cero_conserva_los_porcentajes()
        ' With zero totals for items 8 to 10, a value-mode save must still pass and keep their
        ' stored percentages unchanged.
        Servidor.Reiniciar("update doc_itemDocumento set totalEjecutado=0, totalPlaneado=0 where id in (8, 9, 10);")
        Dim p As New Pagina("?d=2")
        p.Enviar("rbl_totales$0", "rbl_totales", "0")
        p.Enviar("rbl_porcentajeOrValor$1", "rbl_porcentajeOrValor", "1")
        p.Enviar("bti_guardarPorcentaje.")
        Assert.Equal("", p.Texto("lbl_errorSuma"))
        Assert.Equal("0.0|0.0|100.0" & vbLf & "100.0|0.0|0.0", Servidor.Consultar("select porcentajeCliente, porcentajeDistribuidor, porcentajeFabricante from doc_itemDocumento where id in (8, 9)"))
        Assert.Equal(4, New Pagina("?d=2").Filas())
    End Sub

    <Fact>
    Public Sub Un_error_de_la_base_al_guardar_el_reparto_se_muestra()
        ' The triggers abort updates on both the item table and the order table, so both the
        ' item-by-item save and the totals save must show the message.
        Servidor.Reiniciar("create trigger t before update on doc_itemDocumento begin select raise(abort, 'sin permiso'); end;" &
                           "create trigger u before update on [doc_documento.ot] begin select raise(abort, 'sin permiso'); end;")
        Dim p As New Pagina("?d=1")
        p.Enviar("bti_guardarPorcentaje.")
        Assert.Contains("sin permiso", p.Texto("lbl_errorSuma"))
        p = New Pagina("?d=1")
        p.Enviar("rbl_totales$1", "rbl_totales", "1")
        p.Enviar("bti_guardarPorcentaje.", Pagina.Fila(0) & "txt_cliente", "100")
        Assert.Contains("sin permiso", p.Texto("lbl_errorSuma"))
    End Sub

    <Fact>
    Public Sub Una_categoria_marcada_entrega_su_reparto_a_sus_hijos()
        Dim p As New Pagina("?d=1")
        ' With the category's checkbox on, its 40/40/20 passes to rows 1 and 2, while row 3 keeps
        ' 100/0/0.
        p.Enviar("bti_guardarPorcentaje.", Pagina.Fila(0) & "chb_habilitar", "on", Pagina.Fila(0) & "txt_cliente", "40", Pagina.Fila(0) & "txt_proveedor", "40", Pagina.Fila(0) & "txt_otro", "20")
        Assert.Equal({"40/40/20", "40/40/20", "40/40/20", "100/0/0"}, Enumerable.Range(0, 4).Select(Function(i) Porcentajes(New Pagina("?d=1"), i)))
        p = New Pagina("?d=1")
        p.Enviar("rbl_porcentajeOrValor$1", "rbl_porcentajeOrValor", "1")
        ' 125000 / 100000 / 25000 of row 0's 250000 total gives 50/40/10, and after this save
        ' distribuyeCentros reads 1.
        p.Enviar("bti_guardarPorcentaje.", Pagina.Fila(0) & "chb_habilitar", "on", Pagina.Fila(0) & "txt_clienteValor", "125000", Pagina.Fila(0) & "txt_proveedorValor", "100000", Pagina.Fila(0) & "txt_otroValor", "25000")
        p = New Pagina("?d=1")
        Assert.Equal({"50/40/10", "50/40/10", "50/40/10"}, Enumerable.Range(0, 3).Select(Function(i) Porcentajes(p, i)))
        Assert.Equal("1", Servidor.Consultar("select distribuyeCentros from [doc_documento.ot] where id=1"))
    End Sub
End Class
