''' <summary>
''' Holds the flags and identifiers from a folder's Info block. cShareFileFolder maps CanAddFolder,
''' CanDeleteChildItems, CanDownload and CanUpload onto its KHCan properties. Keys missing from the
''' JSON leave Booleans False. MetaData and DataType get filled because NewFolder renames the odata
''' keys throughout the whole response, nested blocks included.
''' </summary>
Friend Class cShareFileInfo
    Public Property HasVroot As Boolean
    Public Property IsSystemRoot As Boolean
    Public Property IsAccountRoot As Boolean
    Public Property IsVRoot As Boolean
    Public Property IsMyFolders As Boolean
    Public Property IsAHomeFolder As Boolean
    Public Property IsMyHomeFolder As Boolean
    Public Property IsAStartFolder As Boolean
    Public Property IsSharedFolder As Boolean
    Public Property IsPassthrough As Boolean
    Public Property CanAddFolder As Boolean
    Public Property CanAddNode As Boolean
    Public Property CanView As Boolean
    Public Property CanDownload As Boolean
    Public Property CanUpload As Boolean
    Public Property CanSend As Boolean
    Public Property CanDeleteCurrentItem As Boolean
    Public Property CanDeleteChildItems As Boolean
    Public Property CanManagePermissions As Boolean
    Public Property CanCreateOfficeDocuments As Boolean
    Public Property FolderPayID As String
    Public Property ShowFolderPayBuyButton As Boolean
    Public Property MetaData As String
    Public Property DataType As String
    Public Property url As String
End Class
