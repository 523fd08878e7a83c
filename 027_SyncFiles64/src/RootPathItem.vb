''' <summary>One root path of a job: where it is, on which computer and agent, its volume and its
''' options.</summary>
Friend Class RootPathItem
    Friend Delegate Sub AsyncReadFolderContents()
    Friend Delegate Sub AsyncBrowseFolderContents()
End Class
