Imports System.ComponentModel

Namespace SelteRen

    Public Class SelterenLicenseStatus
        Private _OfflineLicenseFilePath As String = String.Empty

        ''' <summary>
        ''' Appends one line to the backing field of MessageFeedback. If String.Format throws, for
        ''' example on a stray brace or on a placeholder such as {2} when only two args are given,
        ''' the raw message is appended unformatted instead, so a bad format string does not abort
        ''' the caller.
        ''' </summary>
        Sub WriteLine(message As String, ParamArray args() As String)
            Try
                _MessageFeedback += String.Format(message, args) & vbCrLf
            Catch ex As Exception
                _MessageFeedback += message & vbCrLf
            End Try
        End Sub
        ''' <summary>
        ''' The sign of each value matters more than its name: ToString tests PluginStatus &gt;= 0
        ''' and ProductLoadEnabled tests &lt;= 0. Unset (0) falls on both sides, so ToString treats
        ''' it like Commercial while loading is still allowed. New members must keep this sign
        ''' convention.
        ''' </summary>
        Public Enum PluginCommercialStatus
            LicenseSystemDisabled = -3
            Beta = -2
            ReleaseCandidate = -1
            Unset = 0
            Commercial = 1
        End Enum

        ''' <summary>
        ''' Only Accepted is positive, and ProductLoadEnabled tests TrialStatus &gt; 0. Accepted is
        ''' therefore the single trial state that enables loading; Ended, Unset and every failure
        ''' value do not.
        ''' </summary>
        Public Enum TrialRequestStatus
            Accepted = 1
            Ended = 0
            NotAvailableForThisProduct = -1
            NotReclaimed = -2
            Unset = -3
            Failure_NetworkAccessRejected = -4
            Failure_DateTime = -5
            Failure_DuplicatedEntries = -6
            Failure_WriteDatabaseError = -7
            Failure_ResultIsNothing = -8
            Failure_Unknown = -9

        End Enum

        ''' <summary>
        ''' Holds the result of a commercial activation query, whose success flag drives
        ''' ProductLoadEnabled and ToString. data is created up front, so ExpirationDate and
        ''' ToString see a non-null object unless Nothing is assigned later.
        ''' </summary>
        <Serializable> Public Class CommercialLicenseStatus
            Property success As Boolean
            Property data As New CommercialLicenseStatusData

            <Serializable> Public Class CommercialLicenseStatusData
                Property Activated As Boolean
                Property Remaining As Integer
                Property Activation_limit As Integer
                Property Instance As String
                Property Product_id As String
                Property Product As String
                Property Message As String
                Property Activations As CommercialLicenseStatusActivation()
                Property Timestamp As Integer
                Property [Error] As String
                Property Code As Integer
                Property Expire_date As String
                Property Status As String

                <Serializable> Public Class CommercialLicenseStatusActivation
                    Property instance As String
                    Property status As String
                    Property platform As String
                    Property activation_time As String
                End Class
            End Class


            ''' <summary>
            ''' With data Nothing the getter returns the default Date (Date.MinValue). An empty
            ''' Expire_date is treated as no expiry and yields now plus 100 years. Otherwise the
            ''' text is parsed in the current culture and throws on unparsable text. The setter
            ''' writes value.ToString in that same culture, so set and get round-trip on one
            ''' machine.
            ''' </summary>
            Property ExpirationDate As Date

                Get
                    If data Is Nothing Then
                        Return Nothing
                    ElseIf String.IsNullOrEmpty(data.Expire_date) Then
                        Return Date.Now.AddYears(100)
                    Else
                        Return Date.Parse(data.Expire_date)
                    End If
                End Get
                Set(value As Date)
                    data.Expire_date = value.ToString
                End Set
            End Property

            Property QueryURL As String = ""
            Property QueryRslt As String = ""
            Property IsOfflineActivation As Boolean = False
            ''' <summary>
            ''' Missing parts are left out. Example: success True, Message "ok" and Error "x" give
            ''' "Enabled - ok # x", while success False with both empty gives just "Disabled".
            ''' </summary>
            Public Overrides Function ToString() As String
                Dim txt As String = IIf(success, "Enabled", "Disabled")
                If data IsNot Nothing AndAlso Not String.IsNullOrEmpty(data.Message) Then
                    txt &= " - " & data.Message
                End If
                If data IsNot Nothing AndAlso Not String.IsNullOrEmpty(data.Error) Then
                    txt &= " # " & data.Error
                End If
                Return txt
            End Function
        End Class

        ''' <summary>
        ''' Unlike CommercialLicenseStatus, data is not created here and stays Nothing until
        ''' assigned.
        ''' </summary>
        <Serializable> Public Class DeactivateSelteRenLicenseResult
            Property success As Boolean
            Property data As DeactivateSelteRenLicenseData
            Property QueryURL As String
            Property QueryRslt As String

            <Serializable> Public Class DeactivateSelteRenLicenseData
                Property [Error] As String
                Property code As Integer
                Property deactivated As Boolean
                Property remaining As Integer
                Property activation_limit As Integer
                Property message As String
                Property timestamp As Integer
            End Class
        End Class


        ''' <summary>
        ''' Builds an offline license from this instance's email, plugin ID, computer ID and key
        ''' plus the given end date. EncryptToString is given the backing field of
        ''' EncryptedOfflineLicense, and that field is then stored in plugin settings under
        ''' PluginID, so the constructor must have filled those values first.
        ''' </summary>
        Public Sub UpdateOfflineLicense(ByVal EndDate As Date)
            Dim ToBeSavedOffline As New SelteRenOfflineLicense(ActivationEmail, PluginID, ComputerUniqueID, EndDate, ProductKey)
            ToBeSavedOffline.EncryptToString(Me._EncryptedOfflineLicense)

            SelteRen_License.PluginSettings_SetEncryptedOfflineLicense(PluginID, _EncryptedOfflineLicense)
        End Sub
        ''' <summary>
        ''' Changes only the success flag; data, and with it ExpirationDate, stays as it was. The
        ''' new value takes effect in ProductLoadEnabled and ToString.
        ''' </summary>
        Public Sub SetCommercialActivationRslt(Valid As Boolean)
            _CommercialActivationRslt.success = Valid
        End Sub
        ''' <summary>
        ''' ComputerUniqueID is computed once here, which runs the WMI query and hashing. _PluginID
        ''' is assigned before SetProductKey and SetActivationEmail because both persist their value
        ''' keyed by _PluginID; calling them earlier would store under Guid.Empty. TrialEndDate
        ''' starts at Date.MinValue, so ProductLoadExpireDate prefers the commercial date until a
        ''' trial date is set.
        ''' </summary>
        Public Sub New(ByRef ProductKey As String, pluginID As Guid, ActivationEmail As String, ProductName As String, EncryptedOfflineLicense As String)
            _ComputerUniqueID = GetComputerUniqueID()

            _PluginID = pluginID
            SetProductKey(ProductKey)
            SetActivationEmail(ActivationEmail)
            _ProductName = ProductName
            _TrialStatus = TrialRequestStatus.Unset
            _PluginStatus = PluginCommercialStatus.Unset
            TrialEndDate = Date.MinValue
            _MessageFeedback = String.Empty
            _EncryptedOfflineLicense = EncryptedOfflineLicense
        End Sub

        ''' <summary>
        ''' Keeps the field and the stored plugin setting in step, so each change of key is
        ''' persisted immediately.
        ''' </summary>
        Friend Sub SetProductKey(productKey As String)
            _ProductKey = productKey
            SelteRen_License.PluginSettings_SetProductKey(_PluginID, _ProductKey)
        End Sub
        Friend Sub SetActivationEmail(activationEmail As String)
            _ActivationEmail = activationEmail
            SelteRen_License.PluginSettings_SetActivationEmail(_PluginID, _ActivationEmail)
        End Sub

        ''' <summary>
        ''' For Unset or Commercial the result is two lines, such as "Commercial license: Disabled"
        ''' and "Trial status: Unset". Negative statuses give one sentence naming the product and
        ''' its status instead.
        ''' </summary>
        Public Overrides Function ToString() As String

            If PluginStatus >= 0 Then
                Return String.Format("Commercial license: {0}{1}Trial status: {2}",
                                     _CommercialActivationRslt.ToString,
                                vbCrLf,
                                _TrialStatus.ToString)
            Else
                Return String.Format("{0} is a {1}. Activation is not required until the status is changed to commercial", _ProductName, _PluginStatus.ToString)
            End If

        End Function

        Public ReadOnly Property ComputerUniqueID As String
        Public ReadOnly Property ActivationEmail As String
        Public ReadOnly Property EncryptedOfflineLicense As String
        Public Property ProductName As String
        Public ReadOnly Property MessageFeedback As String
        Public ReadOnly Property ProductKey As String
        Public ReadOnly Property PluginID As Guid
        Public Property ProductStoreID As Integer
        Public Property TrialStatus As TrialRequestStatus
        Public Property TrialEndDate As DateTime
        Public Property PluginStatus As PluginCommercialStatus
        Public Property CommercialActivationRslt As New SelterenLicenseStatus.CommercialLicenseStatus

        ''' <summary>
        ''' The error flag makes any use of this property fail to compile. The getter returns the
        ''' stored path only when that file exists, and "Undefined" otherwise.
        ''' </summary>
        <Obsolete("Use SelteRen.PluginSettings_OfflineLicenseFilePathExists instead", True)>
        Public ReadOnly Property OfflineLicenseFilePath() As String
            Get
                If System.IO.File.Exists(_OfflineLicenseFilePath) Then
                    Return _OfflineLicenseFilePath
                Else
                    Return "Undefined"
                End If
            End Get
        End Property

        ''' <summary>
        ''' Any one condition is enough: trial Accepted, commercial success, or a PluginStatus other
        ''' than Commercial. Example: status Commercial, trial Ended and success False give False.
        ''' </summary>
        Public ReadOnly Property ProductLoadEnabled As Boolean
            Get
                Return _TrialStatus > 0 Or _CommercialActivationRslt.success Or _PluginStatus <= 0
            End Get
        End Property

        ''' <summary>
        ''' Returns the later of the two dates. With an empty Expire_date the commercial date lies
        ''' about 100 years ahead and wins; with data Nothing it is Date.MinValue, so the trial end
        ''' date is returned.
        ''' </summary>
        Public ReadOnly Property ProductLoadExpireDate As Date
            Get
                If TrialEndDate > _CommercialActivationRslt.ExpirationDate Then
                    Return TrialEndDate
                Else
                    Return _CommercialActivationRslt.ExpirationDate
                End If
            End Get
        End Property

    End Class

End Namespace
