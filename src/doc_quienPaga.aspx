<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="doc_quienPaga.aspx.vb" Inherits="samm_web.forms_doc_quienPaga" %>
<%@ Register TagPrefix="samm" Namespace="samm_controles" Assembly="sammweb" %>
<%@ Register TagPrefix="controles" Namespace="controles" Assembly="sammweb" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>Quién paga</title>
</head>
<body>
    <form runat="server">
        <asp:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:UpdatePanel ID="UpdatePanel1" runat="server">
        <ContentTemplate>
        <asp:Label ID="lbTitulo" runat="server" Text="Quién paga" />
        <samm:controles_general_popup ID="popupInterno" runat="server" />
        <samm:controles_generales_tabs ID="Tabs" runat="server" />
        <samm:controles_general_informacion ID="inf_documento" runat="server" />
        <asp:Panel ID="Panel2" runat="server">
            <asp:RadioButtonList ID="rbl_totales" runat="server" AutoPostBack="true" RepeatDirection="Horizontal">
                <asp:ListItem Value="0" Selected="True" />
                <asp:ListItem Value="1" />
            </asp:RadioButtonList>
            <asp:RadioButtonList ID="rbl_porcentajeOrValor" runat="server" AutoPostBack="true" RepeatDirection="Horizontal">
                <asp:ListItem Value="0" Selected="True" />
                <asp:ListItem Value="1" />
            </asp:RadioButtonList>
            <asp:Label ID="lbl_salariominimo" runat="server" />
            <asp:TextBox ID="txt_salariominimo" runat="server" ReadOnly="true" />
            <asp:DropDownList ID="drp_columna" runat="server">
                <asp:ListItem Value="1" Text="Cliente" />
                <asp:ListItem Value="2" Text="Proveedor" />
                <asp:ListItem Value="3" Text="Otro" />
            </asp:DropDownList>
            <controles:BotonImagen ID="bti_autocompletar" runat="server" ImageUrl="~/images/interfaz/autocompletar.gif" AlternateText="Autocompletar" ToolTip="Autocompletar" />
        </asp:Panel>
        <asp:Label ID="lbl_centroCosto" runat="server" Text="Centros de costo" />
        <samm:controles_busquedaAvanzada ID="bus_centroCosto" runat="server" a_str_tabla="doc_centroCosto" />
        <asp:GridView ID="grd_centroCosto" runat="server" AutoGenerateColumns="false">
            <Columns>
                <asp:TemplateField HeaderText="Centro de costo">
                    <ItemTemplate>
                        <asp:Label ID="lbl_id" runat="server" Text='<%# Eval("id") %>' style="display:none" />
                        <%# Eval("centroCosto") %>
                    </ItemTemplate>
                </asp:TemplateField>
                <asp:TemplateField HeaderText="%">
                    <ItemTemplate>
                        <asp:TextBox ID="txt_porcentaje" runat="server" Text='<%# Eval("porcentaje") %>' Columns="5" />
                    </ItemTemplate>
                </asp:TemplateField>
                <asp:TemplateField>
                    <ItemTemplate>
                        <controles:BotonImagen ID="bti_eliminarCentroCosto" runat="server" CommandArgument='<%# Eval("id") %>' OnClick="bti_eliminarCentroCosto_Click"
                            ImageUrl="~/images/interfaz/eliminar.gif" AlternateText="Eliminar" ToolTip="Eliminar" />
                    </ItemTemplate>
                </asp:TemplateField>
            </Columns>
        </asp:GridView>
        <controles:BotonImagen ID="bti_guardarCentroCosto" runat="server" ImageUrl="~/images/interfaz/guardar.gif" AlternateText="Guardar" ToolTip="Guardar" />
        <asp:Label ID="lbl_mensajeCentro" runat="server" />
        <asp:ValidationSummary ID="vls_centro" runat="server" />
        <asp:Panel ID="Panel1" runat="server">
            <asp:Label ID="lbl_flujoDoc" runat="server" />
            <asp:Label ID="lbl_errorSuma" runat="server" />
            <asp:GridView ID="grd_porcentaje" runat="server" AutoGenerateColumns="false">
                <Columns>
                    <asp:TemplateField>
                        <ItemTemplate>
                            <asp:Label ID="lbl_id_item" runat="server" Text='<%# Eval("id") %>' style="display:none" />
                            <asp:Label ID="lbl_id_itemPadre" runat="server" Text='<%# Eval("itemPadre") %>' style="display:none" />
                            <asp:CheckBox ID="chb_habilitar" runat="server" />
                        </ItemTemplate>
                    </asp:TemplateField>
                    <asp:TemplateField HeaderText="Ítem">
                        <ItemTemplate>
                            <asp:Label ID="lbl_espacios" runat="server" Text='<%# Eval("item_espacio") %>' /><%# Eval("item") %>
                        </ItemTemplate>
                    </asp:TemplateField>
                    <asp:TemplateField HeaderText="Cliente">
                        <ItemTemplate>
                            <asp:TextBox ID="txt_cliente" runat="server" Text='<%# Eval("cliente") %>' Columns="5" />
                            <asp:TextBox ID="txt_clienteValor" runat="server" Text='<%# Eval("clientevalor") %>' Columns="10" Enabled="false" />
                            <asp:TextBox ID="txt_clienteSalariominimo" runat="server" Columns="3" Enabled="false" Visible="false" />
                        </ItemTemplate>
                    </asp:TemplateField>
                    <asp:TemplateField HeaderText="Proveedor">
                        <ItemTemplate>
                            <asp:TextBox ID="txt_proveedor" runat="server" Text='<%# Eval("proveedor") %>' Columns="5" />
                            <asp:TextBox ID="txt_proveedorValor" runat="server" Text='<%# Eval("proveedorvalor") %>' Columns="10" Enabled="false" />
                            <asp:TextBox ID="txt_proveedorSalariominimo" runat="server" Columns="3" Enabled="false" />
                        </ItemTemplate>
                    </asp:TemplateField>
                    <asp:TemplateField HeaderText="Otro">
                        <ItemTemplate>
                            <asp:TextBox ID="txt_otro" runat="server" Text='<%# Eval("fabricante") %>' Columns="5" />
                            <asp:TextBox ID="txt_otroValor" runat="server" Text='<%# Eval("fabricantevalor") %>' Columns="10" Enabled="false" />
                            <asp:TextBox ID="txt_otroSalariominimo" runat="server" Columns="3" Enabled="false" />
                        </ItemTemplate>
                    </asp:TemplateField>
                    <asp:TemplateField>
                        <ItemTemplate>
                            <asp:Label ID="lbl_diferencia" runat="server" Text='<%# Eval("Diferencia") %>' />
                        </ItemTemplate>
                    </asp:TemplateField>
                    <asp:TemplateField>
                        <ItemTemplate>
                            <asp:TextBox ID="txt_total" runat="server" Text='<%# Eval("Total") %>' Columns="10" ReadOnly="true" />
                        </ItemTemplate>
                    </asp:TemplateField>
                </Columns>
            </asp:GridView>
            <controles:BotonImagen ID="bti_guardarPorcentaje" runat="server" ImageUrl="~/images/interfaz/guardar.gif" AlternateText="Guardar" ToolTip="Guardar" />
            <asp:ValidationSummary ID="vls_porcentaje" runat="server" />
        </asp:Panel>
        </ContentTemplate>
        </asp:UpdatePanel>
    </form>
</body>
</html>
