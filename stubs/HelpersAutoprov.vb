' Stand-in for the maker's HelpersAutoprov library; its licence server can't be had, and the stand-in for it always refuses.
Namespace HelpersAutoprov
    Namespace XLicense
        Public Class Lic
        End Class
    End Namespace

    Namespace dbSync
        Public Module PhoneLicensing
            Function SyncLicenses(ByVal MyLIC As XLicense.Lic, ByVal conf As AutoprovLibs.v2.Structures.Config, ByVal AccountPerRequest As Integer, ByVal id As Integer, ByVal licensekey As String) As List(Of AutoprovLibs.v2.Structures.Sync.SyncResult)
                Return New List(Of AutoprovLibs.v2.Structures.Sync.SyncResult)
            End Function
        End Module
    End Namespace
End Namespace
