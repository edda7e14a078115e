''' <summary>
''' Selects a link-button or image-button style; values start at one.
''' </summary>
Public Enum StyleGoTo
    LinkButton = 1
    ImageButton = 2
End Enum
