Imports System.Web
Imports System.Web.Script.Serialization

Public Class handler_mia_autoprov
    Implements System.Web.IHttpHandler

    Sub ProcessRequest(ByVal context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest

        ' The posted body is read completely and URL-decoded as UTF-8 before JSON deserialization,
        ' so the client sends URL-encoded JSON.
        Dim reader As New System.IO.StreamReader(context.Request.InputStream)
        Dim data As String = reader.ReadToEnd()
        data = System.Web.HttpUtility.UrlDecode(data, System.Text.Encoding.UTF8)
        Dim jss As New JavaScriptSerializer
        Dim x As AutoprovLibs.Sandbox.MiaProvisioing.HandlerRequest = jss.Deserialize(Of AutoprovLibs.Sandbox.MiaProvisioing.HandlerRequest)(data)
        ' The licence lookup, the sync and the licence fields all take their values from
        ' QS.Params, not from the deserialized body.
        Dim QS As New AutoprovLibs.Sandbox.MiaProvisioing.QueryString
        ' This flag allows at most one sync-and-retry per request. Without it, the GoTo Start
        ' below could loop forever while the licence stays missing.
        Dim tmpAlreadUpdatedConfig As Boolean = False


        Dim LC As AutoprovLibs.v2017.Structures.LicenseCode
Start:
        ' This is the GoTo Start target, so after a successful sync the lookup runs again with the
        ' same parameters.
        LC = AutoprovLibs.v2017.Queries.PhoneLicensing.GetPhoneLicense(QS.Params.schemeguid, QS.Params.phoneid, QS.Params.prevphoneid, CInt(QS.Params.brandid), QS.Params.licensekey)

        ' The branch runs when no licence GUID was found, or when no phone entry is both Active
        ' and matches this phone id. Because And does not short-circuit, both parts of the lambda
        ' are evaluated for each entry.
        If (String.IsNullOrEmpty(LC.GUID) OrElse LC.LicenseCodePhoneIds.Find(Function(y) y.PhoneStatus = AutoprovLibs.v2017.Enums.LicenseCodePhoneIDStatus.Active And y.PhoneId = QS.Params.phoneid) Is Nothing) Then
            If Not tmpAlreadUpdatedConfig Then
                tmpAlreadUpdatedConfig = True
                Dim conf As AutoprovLibs.v2.Structures.Config = AutoprovLibs.v2.Config.GetConfig(False, 0)
                Dim AccountPerRequest As Integer = 5
                Dim MyLIC As HelpersAutoprov.XLicense.Lic = HttpContext.Current.Application("AppVarName_License")
                ' The licence object is read from application state, and accounts are synced five
                ' per request, filtered by the requested licence key.
                Dim Result As System.Collections.Generic.List(Of AutoprovLibs.v2.Structures.Sync.SyncResult) = HelpersAutoprov.dbSync.PhoneLicensing.SyncLicenses(MyLIC, conf, AccountPerRequest, 211, QS.Params.licensekey)

                ' The lookup is retried only when the sync returned at least one result and the
                ' first result reports more than zero phone ids. For example, if the first lookup
                ' misses and the sync reports 3, the code jumps to Start once; a second miss then
                ' falls through with LC unchanged.
                If Not Result.Count <= 0 Then
                    If Result.Item(0).CountLicenseCodesPhoneIDs > 0 Then GoTo Start
                End If

            End If
        End If


        Dim PhoneStatus As String = ""
        ' This matches the phone id whatever its status, so an inactive entry still supplies
        ' PhoneStatus. If no entry matches, PhoneStatus stays empty.
        Dim tmpPhoneID As AutoprovLibs.v2017.Structures.LicenseCodePhoneId = LC.LicenseCodePhoneIds.Find(Function(y) y.PhoneId = QS.Params.phoneid)
        If Not tmpPhoneID Is Nothing Then
            PhoneStatus = tmpPhoneID.PhoneStatus
        End If

        x.License = New AutoprovLibs.Sandbox.MiaProvisioing.HandlerRequest.c_License
        x.License.SchemeGUID = QS.Params.schemeguid
        x.License.BrandID = QS.Params.brandid
        x.License.PartnerID = QS.Params.xxx_partnerID
        x.License.LanguageID = QS.Params.lang
        x.License.SDKLicensedFunctionality = AutoprovLibs.v2017.Cloud.Tools.GetSDKFunctionality(QS.Params.schemeguid, False)

        x.License.SymmetricEncryptionCapabilities = "4103"
        x.License.AsymmetricEncryptionCapabilities = "65600"
        x.License.CustomerNumber = LC.CustomerNumber
        x.License.LicenseKey = LC.LicenseKey
        ' Both flags are sent as 1 or 0 rather than as Booleans.
        x.License.IsCurrentlyInTrialMode = IIf(LC.IsTestKey, 1, 0)
        x.License.IsLicenseKeyActive = If(LC.IsActive, 1, 0)
        ' The available count and the total allowed count are both set from the same
        ' LicenseCounter.
        x.License.CachedValueAvailableNumOfLicenses = LC.LicenseCounter
        x.License.CachedValueTotalNumOfLicensesAllowed = LC.LicenseCounter
        x.License.HasThisInstallationBeenActivated = PhoneStatus
        x.License.WaitingPeriodDaysSinceLastSuccessfulLicCheck = "45"

        Dim webLicURLs As System.Collections.Generic.List(Of AutoprovLibs.Sandbox.MiaProvisioing.HandlerRequest.c_Licensing.URL)
        webLicURLs = New System.Collections.Generic.List(Of AutoprovLibs.Sandbox.MiaProvisioing.HandlerRequest.c_Licensing.URL)
        With webLicURLs
            .Add(New AutoprovLibs.Sandbox.MiaProvisioing.HandlerRequest.c_Licensing.URL With {.SetValue = 4, .URL = "http://val.host-a.example/NinjaAutoprovWebService/svc.aspx"})
            .Add(New AutoprovLibs.Sandbox.MiaProvisioing.HandlerRequest.c_Licensing.URL With {.SetValue = 4, .URL = "http://val.host-b.example/NinjaAutoprovWebService/svc.aspx"})
            .Add(New AutoprovLibs.Sandbox.MiaProvisioing.HandlerRequest.c_Licensing.URL With {.SetValue = 4, .URL = "http://val.host-c.example/NinjaAutoprovWebService/svc.aspx"})
        End With

        Dim licURLs As System.Collections.Generic.List(Of AutoprovLibs.Sandbox.MiaProvisioing.HandlerRequest.c_Licensing.URL)
        licURLs = New System.Collections.Generic.List(Of AutoprovLibs.Sandbox.MiaProvisioing.HandlerRequest.c_Licensing.URL)
        With licURLs
            .Add(New AutoprovLibs.Sandbox.MiaProvisioing.HandlerRequest.c_Licensing.URL With {.SetValue = 4, .URL = "https://www.host-b.example/NinjaAutoprov/license.aspx?test=1&test=2&datenbankvalue=<dbssss[tblname[xy]]"})
            .Add(New AutoprovLibs.Sandbox.MiaProvisioing.HandlerRequest.c_Licensing.URL With {.SetValue = 4, .URL = "https://fallback.host-b.example/NinjaAutoprov/license.aspx"})
        End With


        x.Licensing = New AutoprovLibs.Sandbox.MiaProvisioing.HandlerRequest.c_Licensing() With {.WebLicURLs = webLicURLs, .LicURLs = licURLs}

        ' x now holds the client request plus the License and Licensing blocks, and all of these
        ' go into the XML.
        Dim xDoc As System.Xml.XmlDocument = AutoprovLibs.Sandbox.MiaProvisioing.Tools.BuildConfigurationXML(x)


        ' Any buffered output is cleared first, so the body holds only the XML. The headers that
        ' follow forbid caching, and the -1 expiry marks the response as already expired.
        context.Response.Clear()
        context.Response.ContentType = "text/xml"
        context.Response.ContentEncoding = System.Text.Encoding.UTF8
        context.Response.Cache.SetCacheability(HttpCacheability.NoCache)
        context.Response.Expires = -1
        context.Response.Cache.SetAllowResponseInBrowserHistory(True)

        xDoc.Save(context.Response.Output)


        ' Response.End ends the request after the XML is written, so nothing else is appended to
        ' the body.
        context.Response.End()
    End Sub

    ''' <summary>
    ''' Returning False makes ASP.NET create a new handler instance for every request.
    ''' </summary>
    ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

End Class
