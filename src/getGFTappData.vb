' Resolves the current product's application path: once the application and connection are
' prepared for _solbenia_prductName, the product name picks the key that getLocalData reads from
' LOCAL data.
Imports log4net
Imports System.Reflection

Public Class getGFTappData
    Private Shared ReadOnly log As ILog = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType)

    Public Shared Function getAppPath() As String
        Try
            InitApplicationPrep(_solbenia_prductName)
            initializeConnectionObject(_solbenia_prductName)
            Dim localAppData As String = ""
            If _solbenia_prductName = "RPOS7" Then
                localAppData = "RPOS7PATH"

            ElseIf _solbenia_prductName = "RPOS6" Then
                localAppData = "RPOSPATH"

            ElseIf _solbenia_prductName = "DE" Then
                localAppData = "DEPATH"
            End If
            getAppPath = getLocalData(localAppData, "LOCAL")
        Catch ex As Exception
            log.Error(ex.Message)
        End Try
    End Function
End Class
