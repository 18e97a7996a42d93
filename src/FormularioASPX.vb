''' <summary>
''' Pagina base de los formularios: guarda el popup que la pagina coloca.
''' </summary>
Public Class FormularioASPX
    Inherits Page

    Public Property popup As samm_controles.controles_general_popup
End Class
