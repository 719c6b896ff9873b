' The project's resources: the images the search control shows in its menus. The image files are
' embedded in the assembly (src/VelbeNor.vbproj) under their file names.
Namespace My.Resources
    Friend Module Resources
        ''' <summary>Icon of the group menu's "Collection Matches" entry (16x16).</summary>
        Friend ReadOnly Property collection_matches As Image
            Get
                Using s = GetType(Resources).Assembly.GetManifestResourceStream("collection_matches.png")
                    Return New Bitmap(Image.FromStream(s))
                End Using
            End Get
        End Property
    End Module
End Namespace
