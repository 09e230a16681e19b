Imports System.IO


Namespace SelteRen
''' <summary>
''' This class stores the state of the license validation process.
''' </summary>
Public Class SelterenLicenseStatus
    Private _OfflineLicenseFilePath As String = String.Empty


    Public ReadOnly Property ComputerUniqueID As String
    Public ReadOnly Property ActivationEmail As String
    ''' <summary>
    ''' A license uniquely created for the license and stored on disk. The computer unique Id is encrypted using the ActivationEmail as our encryption key
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property EncryptedOfflineLicense As String
    Public Property ProductName As String
    Public ReadOnly Property MessageFeedback As String
    Public ReadOnly Property ProductKey As String

    Public ReadOnly Property PluginID As Guid

    Public Property ProductStoreID As Integer
    Public Property TrialStatus As TrialRequestStatus
    Public Property TrialEndDate As DateTime
    Public Property PluginStatus As PluginCommercialStatus
    Public Property CommercialActivationRslt As New CommercialLicenseStatus() 'The success status of the commercial license. Set to nothing when a new status is to be compared


    Public ReadOnly Property ProductLoadEnabled As Boolean
        Get
            ' Or evaluates every operand, so CommercialActivationRslt must not be Nothing here.
            ' Only an Accepted trial (1) counts, and any PluginStatus of zero or below, including
            ' Unset, lets the product load without a licence.
            Return _TrialStatus > 0 Or CommercialActivationRslt.success Or PluginStatus <= 0
        End Get
    End Property

    ''' <summary>
    ''' Defines the date where product might expire and needs to be renewed.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public ReadOnly Property ProductLoadExpireDate As Date
        Get
            ' The later of the two dates wins. With Nothing data the commercial side is
            ' Date.MinValue, so the trial end decides. With an empty expiry it is a hundred years
            ' ahead, so the commercial side decides.
            Return If(TrialEndDate > CommercialActivationRslt.ExpirationDate, TrialEndDate, CommercialActivationRslt.ExpirationDate)
        End Get
    End Property

    ''' <summary>
    ''' OBSOLETE: Use PluginSettings_OfflineLicenseFilePathExists() function instead. 
    ''' Warning: This function is only checking for the existence of an offline license file.
    ''' </summary>
    ''' <returns></returns>
    <Obsolete("Use SelteRen.PluginSettings_OfflineLicenseFilePathExists instead", True)>
    Public ReadOnly Property OfflineLicenseFilePath As String
        Get
            Return If(File.Exists(_OfflineLicenseFilePath), _OfflineLicenseFilePath, "Undefined")
        End Get
    End Property

    ''' <summary>
    ''' Every value below Commercial lets the product load regardless of licence.
    ''' </summary>
    Public Enum PluginCommercialStatus
        LicenseSystemDisabled = -3
        Beta                  = -2
        ReleaseCandidate      = -1
        Unset                 = 0
        Commercial            = 1
    End Enum
    ''' <summary>
    ''' For the current versions, trails are unlimited number of time but for the same product and the same computer
    ''' </summary>
    Public Enum TrialRequestStatus
        Accepted                          = 1
        Ended                             = 0
        NotAvailableForThisProduct        = -1
        NotReclaimed                      = -2
        Unset                             = -3

        Failure_NetworkAccessRejected     = -4
        Failure_DateTime                  = -5
        Failure_DuplicatedEntries         = -6

        Failure_WriteDatabaseError        = -7
        Failure_ResultIsNothing           = -8
        Failure_Unknown                   = -9
    End Enum

    <Serializable()>
    Public Class CommercialLicenseStatus

        Public Property success As Boolean   'Result of a valid license was found.

        ''' <summary>
        ''' Starts with an empty expiry, so a new status reads as never expiring until data is
        ''' replaced.
        ''' </summary>
        Public Property data As New CommercialLicenseStatusData()
        Public Property QueryURL As String = ""
        Public Property QueryRslt As String = ""
        Public Property IsOfflineActivation As Boolean = False


        ''' <summary>
        ''' Used to simulate a change in absolute dates over time in relative dates.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        Public Property ExpirationDate As DateTime
            Get
                If _data Is Nothing Then
                    Return Date.MinValue
                ElseIf String.IsNullOrEmpty(_data.Expire_date) Then
                    ' An empty expiry means no expiry. It is recomputed on every read, so it stays
                    ' ahead of the clock.
                    Return DateTime.Now.AddYears(100)
                Else
                    ' Parsed with the current culture, and it throws FormatException on text it
                    ' cannot read. The setter writes with the same culture, so values round-trip
                    ' only on one culture.
                    Return Date.Parse(_data.Expire_date)
                End If
            End Get
            Set(value As DateTime)
                ' Requires data to be set, or this throws NullReferenceException.
                _data.Expire_date = value.ToString
            End Set
        End Property

        Public Overrides Function ToString() As String
            ' IIf returns Object, hence CStr.
            Dim rslt As String = CStr(IIf(success, "Enabled", "Disabled"))
            If data IsNot Nothing AndAlso Not String.IsNullOrEmpty(data.Message) Then rslt = rslt & " - " & data.Message
            If data IsNot Nothing AndAlso Not String.IsNullOrEmpty(data.Error) Then rslt = rslt & " # " & data.Error
            Return rslt
        End Function

        ''' <summary>
        ''' All the data found an a json file fetched by the web page must be converted into this class object.
        ''' </summary>
        <Serializable()>
        Public Class CommercialLicenseStatusData
            'Commercial license
            Public Property Activated As Boolean
            Public Property Remaining As Integer
            Public Property Activation_limit As Integer
            Public Property Instance As String
            Public Property Product_id As String
            Public Property Product As String
            Public Property Message As String
            Public Property Activations As CommercialLicenseStatusActivation()
            Public Property Timestamp As Integer
            'error message
            Public Property [Error] As String
            Public Property Code As Integer
            Public Property Expire_date As String
            Public Property Status As String

            <Serializable()>
            Public Class CommercialLicenseStatusActivation
                Public Property instance As String
                Public Property status As String
                Public Property platform As String
                Public Property activation_time As String
            End Class
        End Class
    End Class

    <Serializable()>
    Public Class DeactivateSelteRenLicenseResult
        Public Property success As Boolean
        Public Property data As DeactivateSelteRenLicenseData

        Public Property QueryURL As String
        Public Property QueryRslt As String

        <Serializable()>
        Public Class DeactivateSelteRenLicenseData
            Public Property [Error] As String
            Public Property code As Int32
            Public Property deactivated As Boolean
            Public Property remaining As Int32
            Public Property activation_limit As Int32
            Public Property message As String
            Public Property timestamp As Int32
        End Class
    End Class
    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="ProductKey">A legacy SelteRen product key for backward compatibilty</param>
    ''' <param name="pluginID"></param>
    ''' <param name="ActivationEmail"></param>
    ''' <param name="ProductName"></param>
    Public Sub New(ByRef ProductKey As String,
                pluginID As Guid,
                ActivationEmail As String,
                ProductName As String,
                EncryptedOfflineLicense As String)
        _ComputerUniqueID = Selteren_WebAndCryptography.GetComputerUniqueID

        Call SetProductKey(ProductKey)
        _PluginID = pluginID
        ' This runs after _PluginID is assigned, so the e-mail is stored under this plugin.
        Call SetActivationEmail(ActivationEmail)

        _ProductName = ProductName

        ' Unset is -3, so the trial side keeps loading off until a trial is accepted.
        _TrialStatus = TrialRequestStatus.Unset

        ' Unset is 0, which by itself enables loading until a commercial status is set.
        _PluginStatus = PluginCommercialStatus.Unset
        ' Nothing is Date.MinValue here, so any commercial expiry outranks it.
        _TrialEndDate = Nothing

        _MessageFeedback = String.Empty
        _EncryptedOfflineLicense = EncryptedOfflineLicense
    End Sub


    ''' <summary>
    ''' overrides the inherited ToString()
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function ToString() As String
        ' Beta, ReleaseCandidate and LicenseSystemDisabled take the first branch. Unset (0)
        ' reports the commercial and trial results.
        Return If(PluginStatus < 0, $"{_ProductName} is a {_PluginStatus.ToString}. Activation is not required until the status is changed to commercial",
        $"Commercial license: {_CommercialActivationRslt.ToString}{vbNewLine}Trial status: {_TrialStatus.ToString}")
    End Function


    Public Sub WriteLine(message As String, ParamArray args() As String)
        Try
            ' String.Format throws FormatException when placeholders do not match args. The raw
            ' message is then kept, one line per call.
            _MessageFeedback &= String.Format(message, args) & vbNewLine
        Catch ex As Exception
            _MessageFeedback &= message & vbNewLine
        End Try
    End Sub

    Friend Sub SetProductKey(productKey As String)
        _ProductKey = productKey
        Call SelteRen_License.PluginSettings_SetProductKey(Me.PluginID, _ProductKey)
    End Sub

    Friend Sub SetActivationEmail(activationEmail As String)
        _ActivationEmail = activationEmail
        Call SelteRen_License.PluginSettings_SetActivationEmail(Me.PluginID, _ActivationEmail)
    End Sub

    Public Sub SetCommercialActivationRslt(Valid As Boolean)
        ' Only the flag changes. The fetched data and its expiry date are kept.
        _CommercialActivationRslt.success = Valid
    End Sub

    Public Sub UpdateOfflineLicense(EndDate As DateTime)
        ' Built from the current e-mail, plugin, computer ID and key, so those must be set before
        ' calling.
        With New SelteRenOfflineLicense(Me.ActivationEmail, Me.PluginID, Me.ComputerUniqueID, EndDate, Me.ProductKey)
            .EncryptToString(_EncryptedOfflineLicense)
            SelteRen_License.PluginSettings_SetEncryptedOfflineLicense(Me.PluginID, _EncryptedOfflineLicense)
        End With
    End Sub

End Class
End Namespace
