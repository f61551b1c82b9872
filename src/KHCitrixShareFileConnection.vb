''' <summary>
''' Holds a single iKHShare in a shared property that is visible across the assembly.
''' </summary>
Friend Class KHCitrixShareFileConnection
    Public Shared Property KHShare As iKHShare
End Class
