' Stand-in for the maker's AutoprovLibs library, which can't be had: only what the handler calls, with src/App_Data/licenses.json as the licence database.
Namespace AutoprovLibs.Sandbox.MiaProvisioing
    Public Class HandlerRequest
        Public License As c_License
        Public Licensing As c_Licensing

        Public Class c_License
            Public SchemeGUID, BrandID, PartnerID, LanguageID, SDKLicensedFunctionality, SymmetricEncryptionCapabilities, AsymmetricEncryptionCapabilities, CustomerNumber, LicenseKey, IsCurrentlyInTrialMode, IsLicenseKeyActive, CachedValueAvailableNumOfLicenses, CachedValueTotalNumOfLicensesAllowed, HasThisInstallationBeenActivated, WaitingPeriodDaysSinceLastSuccessfulLicCheck As String
        End Class

        Public Class c_Licensing
            Public WebLicURLs, LicURLs As List(Of URL)

            Public Class URL
                Public SetValue As Integer
                Public URL As String
            End Class
        End Class
    End Class

    Public Class QueryString
        Public Params As New c_Params

        Public Class c_Params
            Public schemeguid, phoneid, prevphoneid, brandid, licensekey, xxx_partnerID, lang As String
        End Class

        Sub New()
            For Each f In GetType(c_Params).GetFields
                f.SetValue(Params, HttpContext.Current.Request.QueryString(f.Name))
            Next
        End Sub
    End Class

    Public Module Tools
        Function BuildConfigurationXML(ByVal request As HandlerRequest) As XmlDocument
            Dim xDoc As New XmlDocument
            Using w = xDoc.CreateNavigator.AppendChild
                Dim s As New Serialization.XmlSerializer(GetType(HandlerRequest))
                s.Serialize(w, request)
            End Using
            Return xDoc
        End Function
    End Module
End Namespace

Namespace AutoprovLibs.v2017
    Public Class Store
        Public LicenseCodes As List(Of Structures.LicenseCode)
        Public SDKFunctionality As Dictionary(Of String, String)

        Shared Function Load() As Store
            Return New JavaScriptSerializer().Deserialize(Of Store)(IO.File.ReadAllText(HttpContext.Current.Server.MapPath("~/App_Data/licenses.json")))
        End Function
    End Class

    Namespace Structures
        Public Class LicenseCode
            Public GUID, CustomerNumber, LicenseKey As String
            Public IsTestKey, IsActive As Boolean
            Public LicenseCounter As Integer
            Public LicenseCodePhoneIds As New List(Of LicenseCodePhoneId)
        End Class

        Public Class LicenseCodePhoneId
            Public PhoneId As String
            Public PhoneStatus As Enums.LicenseCodePhoneIDStatus
        End Class
    End Namespace

    Namespace Enums
        Public Enum LicenseCodePhoneIDStatus
            Inactive = 0
            Active = 1
        End Enum
    End Namespace

    Namespace Queries
        Public Module PhoneLicensing
            Function GetPhoneLicense(ByVal schemeguid As String, ByVal phoneid As String, ByVal prevphoneid As String, ByVal brandid As Integer, ByVal licensekey As String) As Structures.LicenseCode
                Return If(Store.Load.LicenseCodes.Find(Function(y) y.LicenseKey = licensekey), New Structures.LicenseCode)
            End Function
        End Module
    End Namespace

    Namespace Cloud
        Public Module Tools
            Function GetSDKFunctionality(ByVal schemeguid As String, ByVal useCache As Boolean) As String
                Dim value As String = Nothing
                Store.Load.SDKFunctionality.TryGetValue(schemeguid, value)
                Return value
            End Function
        End Module
    End Namespace
End Namespace

Namespace AutoprovLibs.v2
    Namespace Structures
        Public Class Config
        End Class

        Namespace Sync
            Public Class SyncResult
                Public CountLicenseCodesPhoneIDs As Integer
            End Class
        End Namespace
    End Namespace

    Public Module Config
        Function GetConfig(ByVal useCache As Boolean, ByVal id As Integer) As Structures.Config
            Return New Structures.Config
        End Function
    End Module
End Namespace
