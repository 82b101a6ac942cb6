Namespace Utility
  Friend Class File
#Region "Methods"

    ''' <summary>
    ''' Hands the check straight to IO.File.Exists, which returns False, not an error, for null,
    ''' empty or unreadable paths.
    ''' </summary>
    Friend Shared Function Exists(ByVal fileName As String) As Boolean
      Return IO.File.Exists(fileName)
    End Function

#End Region
  End Class
End Namespace
