Namespace Resources
    ''' <summary>
    ''' Textos del recurso global res_metadata.
    ''' </summary>
    Public Class res_metadata
        Public Shared ReadOnly Property doc_documento_documento As String
            Get
                Return f_str_textoDesdeArchivoRecurso("res_metadata", "doc_documento_documento")
            End Get
        End Property

        Public Shared ReadOnly Property ter_tercero_tercero As String
            Get
                Return f_str_textoDesdeArchivoRecurso("res_metadata", "ter_tercero_tercero")
            End Get
        End Property

        Public Shared ReadOnly Property doc_motivoestado_motivoestado As String
            Get
                Return f_str_textoDesdeArchivoRecurso("res_metadata", "doc_motivoestado_motivoestado")
            End Get
        End Property
    End Class
End Namespace
