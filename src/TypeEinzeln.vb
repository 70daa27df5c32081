''' <summary>
''' One extra single-stem print field, read from the template's settings sheet (SaveInGblVar):
''' the field name, its column header, and the column's width and number format.
''' </summary>
Public Structure TypeEinzeln
    Public Feldname As String
    Public Ueber As String
    Public Breite As Double
    Public Form As String
End Structure
