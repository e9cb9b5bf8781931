' Holds the shared routing-key list and the product name read from app settings, and checks
' network connectivity through the Windows wininet InternetGetConnectedState call.
Imports System.Configuration
Imports System.Runtime.InteropServices
imports log4net

Module modVariables


    <DllImport("wininet", CharSet:=CharSet.Ansi, EntryPoint:="InternetGetConnectedState", ExactSpelling:=True, SetLastError:=True)>
    Private Function InternetGetConnectedState(ByRef dwflags As Integer, ByVal dwReserved As Integer) As Integer

    End Function

    ''' <summary>
    ''' generateRoutingKeys only appends to this list and Start binds every entry in it, so a second
    ''' generation adds repeated keys.
    ''' </summary>
    Public _RoutingKeys As New List(Of String)
    Public _solbenia_prductName As String = ConfigurationSettings.AppSettings.Get("ProductName")

    Public Function IsInternetOn() As Boolean
        Dim dwflags As Integer = Nothing
        If InternetGetConnectedState(dwflags, 0) = 1 Then
            IsInternetOn = True
        Else
            IsInternetOn = False
        End If
    End Function
End Module
