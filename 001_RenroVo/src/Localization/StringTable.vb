Imports System.Reflection

Namespace Localization

''' <summary>
''' The licence code's hidden string table. Its strings are not part of this build, so every
''' lookup gives an empty string.
''' </summary>
Friend NotInheritable Class StringTable
    Friend Shared Function GetString(ByVal id As Integer) As String
        Return String.Empty
    End Function

    Friend Shared Function GetAssemblyPath(ByVal owner As Assembly) As String
        Return owner.Location
    End Function
End Class

End Namespace
