''' <summary>
''' Holds one iKHShare in a shared property, so every caller reads and replaces the same instance.
''' </summary>
Friend Class KHHighQConnection

    Shared Property KHShare As iKHShare

End Class
