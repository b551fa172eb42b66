' Stands in for Tag96 of the maker's NorthernApex library: a 96-bit EPC and its number.
Imports System.Text.RegularExpressions

Namespace NorthernApex.GalaxyTrack.TagStructure
    Public Class Tag96
        ''' <summary>The last 16 hex digits of the EPC read as a number.</summary>
        Public ReadOnly Property TagValue As Long

        Private Sub New(ByVal tagValue As Long)
            Me.TagValue = tagValue
        End Sub

        ''' <summary>Nothing unless hex is exactly 24 hex digits (96 bits).</summary>
        Public Shared Function TryConvertTagHexToTag96(ByVal hex As String) As Tag96
            If hex Is Nothing OrElse Not Regex.IsMatch(hex, "^[0-9A-Fa-f]{24}$") Then Return Nothing
            Return New Tag96(Convert.ToInt64(hex.Substring(8), 16))
        End Function
    End Class
End Namespace
