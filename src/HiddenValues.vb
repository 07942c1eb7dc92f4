''' <summary>
''' Stands in for the product's hidden values and holds none of them: every number and flag
''' is 0 and every string is String.Empty, so no real licence file can be recognised.
''' </summary>
Friend Module HiddenValues

    Friend Function GetNumber(ByVal index As Integer) As Integer
        Return 0
    End Function

    Friend Function GetFlag(ByVal index As Integer) As Integer
        Return 0
    End Function

    Friend Function GetReservedFileName() As String
        Return String.Empty
    End Function

    Friend Function GetOtherReservedFileName() As String
        Return String.Empty
    End Function

    Friend Function GetReservedFileMessage() As String
        Return String.Empty
    End Function

    Friend Function GetSectionPattern() As String
        Return String.Empty
    End Function

    Friend Function GetCommentPrefix() As String
        Return String.Empty
    End Function

    Friend Function GetSectionGroupName() As String
        Return String.Empty
    End Function

    Friend Function GetKeyPattern() As String
        Return String.Empty
    End Function

    Friend Function GetValuePattern() As String
        Return String.Empty
    End Function

    Friend Function GetHeaderPattern() As String
        Return String.Empty
    End Function

End Module
