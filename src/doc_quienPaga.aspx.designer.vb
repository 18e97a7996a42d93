Option Strict On
Option Explicit On


Partial Public Class forms_doc_quienPaga

    '''<summary>
    '''Control lbTitulo.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Para modificarlo, mueva la declaración del campo del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents lbTitulo As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control popupInterno.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Para modificarlo, mueva la declaración del campo del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents popupInterno As Global.samm_controles.controles_general_popup

    '''<summary>
    '''Control Tabs.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Para modificarlo, mueva la declaración del campo del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents Tabs As Global.samm_controles.controles_generales_tabs

    '''<summary>
    '''Control inf_documento.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Para modificarlo, mueva la declaración del campo del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents inf_documento As Global.samm_controles.controles_general_informacion

    '''<summary>
    '''Control rbl_totales.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Para modificarlo, mueva la declaración del campo del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents rbl_totales As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''Control rbl_porcentajeOrValor.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Para modificarlo, mueva la declaración del campo del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents rbl_porcentajeOrValor As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''Control lbl_salariominimo.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Para modificarlo, mueva la declaración del campo del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents lbl_salariominimo As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control txt_salariominimo.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Para modificarlo, mueva la declaración del campo del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents txt_salariominimo As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Control drp_columna.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Para modificarlo, mueva la declaración del campo del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents drp_columna As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Control bti_autocompletar.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Para modificarlo, mueva la declaración del campo del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents bti_autocompletar As Global.controles.BotonImagen

    '''<summary>
    '''Control Panel2.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Para modificarlo, mueva la declaración del campo del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents Panel2 As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''Control lbl_centroCosto.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Para modificarlo, mueva la declaración del campo del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents lbl_centroCosto As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control bus_centroCosto.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Para modificarlo, mueva la declaración del campo del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents bus_centroCosto As Global.samm_controles.controles_busquedaAvanzada

    '''<summary>
    '''Control grd_centroCosto.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Para modificarlo, mueva la declaración del campo del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents grd_centroCosto As Global.System.Web.UI.WebControls.GridView

    '''<summary>
    '''Control bti_guardarCentroCosto.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Para modificarlo, mueva la declaración del campo del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents bti_guardarCentroCosto As Global.controles.BotonImagen

    '''<summary>
    '''Control lbl_mensajeCentro.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Para modificarlo, mueva la declaración del campo del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents lbl_mensajeCentro As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control vls_centro.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Para modificarlo, mueva la declaración del campo del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents vls_centro As Global.System.Web.UI.WebControls.ValidationSummary

    '''<summary>
    '''Control Panel1.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Para modificarlo, mueva la declaración del campo del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents Panel1 As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''Control lbl_flujoDoc.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Para modificarlo, mueva la declaración del campo del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents lbl_flujoDoc As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control lbl_errorSuma.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Para modificarlo, mueva la declaración del campo del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents lbl_errorSuma As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control grd_porcentaje.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Para modificarlo, mueva la declaración del campo del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents grd_porcentaje As Global.System.Web.UI.WebControls.GridView

    '''<summary>
    '''Control bti_guardarPorcentaje.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Para modificarlo, mueva la declaración del campo del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents bti_guardarPorcentaje As Global.controles.BotonImagen

    '''<summary>
    '''Control vls_porcentaje.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Para modificarlo, mueva la declaración del campo del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents vls_porcentaje As Global.System.Web.UI.WebControls.ValidationSummary

    '''<summary>
    '''Objeto Profile protegido.
    '''</summary>
    '''<remarks>
    '''Objeto Profile protegido.
    '''</remarks>
    Protected ReadOnly Property Profile() As Global.System.Web.Profile.DefaultProfile
        Get
            Return CType(Me.Context.Profile, Global.System.Web.Profile.DefaultProfile)
        End Get
    End Property

    '''<summary>
    '''Objeto ApplicationInstance protegido.
    '''</summary>
    '''<remarks>
    '''Objeto ApplicationInstance protegido.
    '''</remarks>
    Protected ReadOnly Property ApplicationInstance() As Global.System.Web.HttpApplication
        Get
            Return Me.Context.ApplicationInstance
        End Get
    End Property
End Class
