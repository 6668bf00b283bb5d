''' <summary>
''' Tags for template header, page and field parts, with template versions numbered one to three.
''' </summary>
Public Enum TemplateFileTag
    Header
    Page
    Field
End Enum
Public Enum TemplateVersion
    Version1 = 1
    Version2 = 2
    Version3 = 3
End Enum
