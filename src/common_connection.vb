Imports System.Collections.Specialized
Imports System.Configuration
Imports System.Data.Common

''' <summary>
''' The database settings of the product, read from App.config.
''' </summary>
Public Module common_connection
    ''' <summary>The password of the product's connection string, handed on to Initializer.exe.</summary>
    Public pSqlpassword As String = ""
    Public pProviderName As String = ""
    Public pConnectionString As String = ""

    ''' <summary>
    ''' Picks the connection string named after the product; its providerName is the ADO.NET
    ''' provider that classConnection uses.
    ''' </summary>
    Public Sub initializeConnectionObject(ByVal productName As String)
        Dim setting As ConnectionStringSettings = ConfigurationManager.ConnectionStrings(productName)
        pProviderName = setting.ProviderName
        pConnectionString = setting.ConnectionString
        Dim builder As New DbConnectionStringBuilder With {.ConnectionString = setting.ConnectionString}
        If builder.ContainsKey("Password") Then pSqlpassword = CStr(builder("Password"))
    End Sub

    ''' <summary>
    ''' The value of key in the App.config section of that name, "" when it is missing.
    ''' </summary>
    Public Function getLocalData(ByVal key As String, ByVal section As String) As String
        Dim values As NameValueCollection = ConfigurationManager.GetSection(section)
        If values Is Nothing OrElse values(key) Is Nothing Then Return ""
        Return values(key)
    End Function
End Module
