''' <summary>
''' Pairs a principal, typed only as Object, with upload, download and view permissions that all
''' default to True.
''' </summary>
Friend Class cShareFileAccessControlItem

    Public Property Principal As Object
    Public Property CanUpload As Boolean = True
    Public Property CanDownload As Boolean = True
    Public Property CanView As Boolean = True

End Class
