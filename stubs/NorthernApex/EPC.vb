' Stands in for the EPC class of the maker's NorthernApex library: a tag's EPC as read.
Namespace NorthernApex.RFID.EPCglobal
    Public Class EPC
        Private ReadOnly mHex As String

        Public Sub New(ByVal hex As String)
            mHex = hex.ToUpperInvariant()
        End Sub

        ''' <summary>The tag's whole EPC in upper-case hex.</summary>
        Public Function GetHexStringFull() As String
            Return mHex
        End Function
    End Class
End Namespace
