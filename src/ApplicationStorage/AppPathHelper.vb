' Finds the machine-wide data folder for this application and builds SQL Server connection
' strings. The configuration code calls DataFolderPath to decide where its settings file goes.
Imports System.IO
Imports System.Data.SqlClient

Namespace ApplicationStorage
    Module AppPathHelper

        Friend Function DataFolderPath() As String
            ' Static keeps the value between calls, so the path is built on the first call and
            ' every later call returns the same cached string.
            Static sPath As String = Nothing
            If sPath Is Nothing Then
                sPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
                ' Trim strips invalid path characters only from the start and end of the company
                ' and product names, not from their middle.
                sPath = Path.Combine(sPath, My.Application.Info.CompanyName.Trim(Path.GetInvalidPathChars()))
                sPath = Path.Combine(sPath, My.Application.Info.ProductName.Trim(Path.GetInvalidPathChars()))
            End If
            Return sPath
        End Function

        Private Function BuildConnectionString(ByVal server As String, ByVal database As String, ByVal integratedSecurity As Boolean, ByVal userId As String, ByVal password As String) As String
            Dim builder As New SqlConnectionStringBuilder()
            builder.ApplicationName = My.Application.Info.ProductName
            builder.ConnectTimeout = 5
            builder.DataSource = server
            builder.InitialCatalog = database
            ' With integrated security, the user ID and password are not set on the builder, so
            ' they never reach the connection string.
            If integratedSecurity Then
                builder.IntegratedSecurity = True
            Else
                builder.IntegratedSecurity = False
                builder.UserID = userId
                builder.Password = password
            End If
            Return builder.ConnectionString
        End Function

    End Module
End Namespace
