' Stands in for the shared constants of the maker's NorthernApex library.
Namespace NorthernApex
    Public Module GlobalStrings
        ''' <summary>Short product name; it starts the name of a settings file moved aside.</summary>
        Public Const C05SHRT2 As String = "KW05"
        ''' <summary>Date and time with milliseconds, safe in a file name.</summary>
        Public Const DT_MS_FMT As String = "yyyyMMdd_HHmmss_fff"
    End Module

    Public Module GlobalFlags
        ''' <summary>False unless a caller sets it.</summary>
        Public TEST_MODE As Boolean = False
    End Module
End Namespace
