Partial Class SearchForm

    ''' <summary>
    ''' Each enum below follows the item order of its combo, because OkDialog casts the selected
    ''' index directly.
    ''' </summary>
    Friend Enum SearchScope
        Folder
        NamedFile
        FindFiles
        SubFile
        SubTree
    End Enum

    Friend Enum MatchMode
        MatchAll
        ExactCaseInsensitive
        FindStrCaseSensitive
        MultiFileFindPattern
        RegexCaseSenstive
    End Enum

    Friend Enum PathMode
        EntryName
        FileName
        FolderName
        RelativePath
        FullPath
    End Enum

    Friend Enum FilterKind
        Unallocated
        Allocated
        Either
    End Enum

    Friend Enum SizeFilter
        Empty
        Incomplete
        Complete
        Unknown
        Any
    End Enum

    Friend Enum ActionKind
        [Select]
        Deselect
    End Enum

End Class
