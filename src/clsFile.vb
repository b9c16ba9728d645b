''' <summary>
''' One file of the update: a line of upd.dat or of version.dat.
''' </summary>
Friend Class clsFile
    Public Name As String
    Public Version As String
    Public Size As Int32
    Public CheckSum As String
    Public Compressed As Boolean
    Public Extension As String
End Class
