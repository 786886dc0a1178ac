''' <summary>
''' Holds the product name and version as public module-wide strings.
''' </summary>
Module Application
  Public ProductName As String = "GALVENO-Archive-Web"
  Public ProductVersion As String = "2.0.0"
End Module
