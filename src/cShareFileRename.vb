''' <summary>
''' Carries a rename request. Its constructor copies the one new name into both Name and FileName.
''' </summary>
Friend Class cShareFileRename
    Property Name As String
    Property FileName As String

    Public Sub New(ByVal sNewName As String)
        Me.Name = sNewName
        Me.FileName = sNewName
    End Sub
End Class
