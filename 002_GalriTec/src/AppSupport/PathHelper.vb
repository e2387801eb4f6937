Imports System.IO
Imports System.Data.SqlClient

Namespace AppSupport
    Module PathHelper

        ' provides the top level folder: I assume you have a product name defined currently
        ' edit as needed
        Friend Function GetDataFolder() As String
            ' Static keeps the path for the life of the process, so it is built only on the first
            ' call.
            Static dataFolder As String = Nothing
            If dataFolder Is Nothing Then
                ' For example, on a usual install this gives C:\ProgramData\<company>\<product>,
                ' with characters not allowed in file names replaced by "_".
                dataFolder = Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData)
                dataFolder = Path.Combine(dataFolder, ReplaceInvalidFileNameChars(My.Application.Info.CompanyName, "_"))
                dataFolder = Path.Combine(dataFolder, ReplaceInvalidFileNameChars(My.Application.Info.ProductName, "_"))
            End If
            Return dataFolder
        End Function

        ''' <summary>
        ''' String.Empty converts to the Char ChrW(0), which ReplaceInvalidFileNameChars treats as
        ''' "remove".
        ''' </summary>
        Public Function SanitizeFileName(text As String) As String
            ' ----- Remove illegal characters from a possible file name.
            Return ReplaceInvalidFileNameChars(text, String.Empty)
        End Function

        ''' <summary>
        ''' For example, "A/B:C" with "_" gives "A_B_C", and with ChrW(0) gives "ABC". The text must
        ''' not be Nothing, or Replace throws.
        ''' </summary>
        Public Function ReplaceInvalidFileNameChars(ByVal text As String, ByVal replaceWith As Char) As String
            ' ----- Remove illegal characters from a possible file name.
            '       By default, they are removed.
            Return Path.GetInvalidFileNameChars().Aggregate(text, Function(current, c) current.Replace(c.ToString, If(replaceWith = ChrW(0), String.Empty, replaceWith.ToString())))
        End Function

        ''' <summary>
        ''' This builds a SQL Server connection string with a 5-second connect timeout in place of
        ''' the default 15.
        ''' </summary>
        Private Function BuildSqlConnectionString(ByVal hostName As String, ByVal databaseName As String, ByVal IsWindowsSecurity As Boolean, ByVal userName As String, ByVal password As String) As String
            'AUTHORIZATION
            'ADO.NET (SQL Server) Microsoft Documentation
            'Connections have a time to wait before returning to “Connecting” state. This behaviour is specified by declaring the Connection Timeout. The default value is 15 seconds. This parameter can be used in the connection string but you can set as well programmatically. Please see in the example below – the easier way is to reduce the waiting time, in other words, the timeout time. In the DTC parameters, the time to wait, by default, is 15 seconds: the sqlconnection needs to establish this connection before the timeout and return to “Connected” state before the timeout of 15 seconds even if the SQL Server service is unavailable.
            'Default installation
            'Server=\HostName
            'System.Data.SqlClient.SqlConnectionStringBuilder

            'Server=HostName
            'Database=DatabaseName
            'Trusted_Connection=True

            'Server=HostName
            'Database=DatabaseName
            'User ID=UserName
            'Password=Password

            Dim connectionStringBuilder As New SqlConnectionStringBuilder With {
                .ApplicationName = My.Application.Info.ProductName,
                .ConnectTimeout = 5,
                .DataSource = hostName,
                .InitialCatalog = databaseName}
            ' With Windows security, the user name and password are not written into the string.
            If IsWindowsSecurity Then
                connectionStringBuilder.IntegratedSecurity = True
            Else
                connectionStringBuilder.IntegratedSecurity = False
                connectionStringBuilder.UserID = userName
                connectionStringBuilder.Password = password
            End If

            Return connectionStringBuilder.ConnectionString
        End Function

    End Module

End Namespace
