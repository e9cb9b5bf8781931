' Gathers license details for the default shop record when constructed: a classConnection to the
' LOCAL database supplies the row, whose license number and fndecript-decoded product code form
' the identity, followed by its upper-cased hex digest from objMd5 and the msm_rcver version. The
' properties only expose these values.
Imports log4net
Imports System.Reflection

Public Class lic_info
    Private Shared ReadOnly log As ILog = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType)
    Private conobj As classConnection
    Private _identity As String
    Private _eidentity As String
    Private _version As String
    Dim objMd5 As New MD5

    Public Sub New()
        Try
            'initialize the connection
            initializeConnectionObject(_solbenia_prductName)
            conobj = New classConnection(getLocalData("DBName", "LOCAL"))
            Dim tblData As New DataTable
            ' Only row 0 is used; when no default row exists, identity and eidentity stay Nothing.
            tblData = conobj.GetDataTable("select * from med_shop_mast where msm_default=1", Nothing)
            If tblData.Rows.Count <> 0 Then
                ' Dashes are stripped first, so license AB-12 with decoded code X yields AB12X.
                _identity = Replace(tblData.Rows(0)("MSM_RAD_LIC_NO"), "-", "") & fndecript(tblData.Rows(0)("MSM_PROD_CODE"), "DECRYPTION_KEY_PLACEHOLDER")
                _eidentity = UCase(objMd5.DigestStrToHexStr(_identity))
            End If
            _version = conobj.GetValueFromTbl("select msm_rcver from med_shop_mast where msm_default=1", True, Nothing, 30)
        Catch ex As Exception
            log.Error(ex.Message)
        End Try
    End Sub

    Public Property identity() As String
        Get
            Return _identity
        End Get
        Set(value As String)
            _identity = value
        End Set
    End Property

    Public Property eidentity() As String
        Get
            Return _eidentity
        End Get
        Set(value As String)
            _eidentity = value
        End Set
    End Property


    Public Property version() As String
        Get
            Return _version
        End Get
        Set(value As String)
            _version = value
        End Set
    End Property

End Class
