' Builds a user's or role's tab layout string, with records separated by "~" and fields by "|"
' (tab name, an optional caption, then a checked flag). It looks first in the session cache, then
' in the user's stored setting, then in the administrator's setting, and finally uses the literal
' "qdfMain|1". A layout taken from one of the fallbacks is written back under the requested id.
' When captions are requested, every "<tab>.Caption" setting is fetched in one query and each
' record is rebuilt as name|caption|flag, and the result is cached in the session.
Imports IxbeVex

Public Module MTabs

    Public Function ReadTabsLine(ByVal sUserIdOrRole As String, Optional ByVal bWithCaptions As Boolean = False, Optional ByRef sKey_out As String = "") As String
        ' Any failing step, such as a record with fewer than two fields, is skipped and execution
        ' continues with whatever values are already set.
        On Error Resume Next
        sKey_out = ""

        Dim s As String
        Dim v As String

        Dim iCount As Integer

        Dim bAdd As Boolean
        Dim bChecked As Boolean

        Dim dtSets As DataTable
        Dim sSettingName As String
        Dim b As String

        Dim l As Integer
        Dim a_sRecords() As String
        Dim a_sFields() As String

        Dim sTabs As String
        Dim sCaption As String


        Dim sSessionKey As String
        Dim sFirstRecord As String
        Dim u_Role As String

        Dim sKey As String
        '
        Dim sAllTabs As String = ""
        Dim sAllCaptions As String = ""
        '
        Dim bPermByRoles As Boolean
        bPermByRoles = Web.HttpContext.Current.Session("PermissionsByRoles")

        ' An empty id means the current user from CDb, and the literal "AdminUserID" is swapped
        ' for the administrator's real id, so both forms share one session key.
        If sUserIdOrRole = "" Then sUserIdOrRole = CDb.UserID
        If sUserIdOrRole = "AdminUserID" Then sUserIdOrRole = CDb.AdminUserID
        u_Role = CDb.UserIdentifierOrRole

        sSessionKey = sUserIdOrRole & ".Tabs"
        ' A cached layout is returned unchanged when its records have the fields that bWithCaptions
        ' asks for (three with captions, else two); sKey_out then stays empty.
        If Web.HttpContext.Current.Session(sSessionKey) > "" Then
            sKey = Web.HttpContext.Current.Session(sSessionKey)
            sFirstRecord = BeforeTilda(sKey)
            b = SubstringCount(sFirstRecord, "|")
            If (b = 2) = bWithCaptions Then Return sKey
        End If


        sSettingName = sSessionKey
        b = ""

        sKey = CDb.ReadDbSetting(sSettingName, b)

        ' A user with no stored layout inherits the administrator's one; bAdd is set only when
        ' that fallback actually found something.
        If sKey = "" Then
            sSessionKey = CDb.AdminUserID & ".Tabs"
            sSettingName = sSessionKey
            b = ""
            sKey = CDb.ReadDbSetting(sSettingName, b)
            bAdd = (sKey > "")
        End If

        If sKey = "" Then
            sKey = "qdfMain|1"
            bAdd = True
        End If

        ' The inherited or default layout is saved under the requested id, so the next read finds
        ' it directly.
        If (bAdd) Then
            CDb.WriteDbSetting(sUserIdOrRole & ".Tabs", sKey)
        End If

        ' Carriage returns are treated as record separators, so a layout stored one record per
        ' line splits the same way as a "~"-joined one.
        If Contains(sKey, vbCr, True) Then sKey = Replace(sKey, vbCr, "~")

        ' The first pass builds a comma-joined IN list of setting names, each "<tab>.Caption"
        ' passed through Quotes with a single quote, so all captions come back in one query.
        If bWithCaptions And sKey > "" Then
            a_sRecords = Split(sKey, "~")
            l = UBound(a_sRecords)
            For iCount = 0 To l
                v = a_sRecords(iCount)
                a_sFields = Split(v, "|")
                sTabs = a_sFields(0)
                If sAllCaptions > "" Then sAllCaptions = sAllCaptions & ", "
                sAllCaptions = sAllCaptions & Quotes(sTabs & ".Caption", "'", False, True, "", False)
            Next
            Debug.Assert(sAllCaptions >= "")

            s = "SELECT * FROM tblSettings WHERE SettingName IN (" & sAllCaptions & ")"
            Dim iRecAff As Integer
            dtSets = GetDataTableBySql(s, Nothing, Nothing, False, False, False, Nothing, "", "", "", iRecAff)

            a_sRecords = Split(sKey, "~")
            l = UBound(a_sRecords)
            For iCount = 0 To l
                sCaption = ""
                v = a_sRecords(iCount)
                ' A record whose text already appears in the output built so far is kept unchanged
                ' and not rebuilt.
                If Contains(sAllTabs, v, False) Then
                    Debug.Assert(True)
                Else
                    a_sFields = Split(v, "|")
                    sTabs = a_sFields(0)
                    ' The second field converts to Boolean and goes back through MyAbs, so
                    ' "qdfMain|1" becomes "qdfMain|<caption>|" plus MyAbs(True).
                    bChecked = a_sFields(1)
                    sCaption = FindValue(dtSets, sTabs & ".Caption", "", "SettingName", "SettingValue")
                    v = sTabs & "|" & sCaption & "|" & MyAbs(bChecked)
                    a_sRecords(iCount) = v
                End If
                sAllTabs = sAllTabs & IIf(sAllTabs > "", "~", "") & v
            Next
            sKey = Join(a_sRecords, "~")
        End If

        Debug.Assert(Contains(sKey, "~", False))

        sFirstRecord = BeforeTilda(sKey)
        b = SubstringCount(sFirstRecord, "|")
        Debug.Assert(b = 2)
        Debug.Assert(sSessionKey > "")
        ' After a fallback sSessionKey holds the administrator's key, so the result is cached under that
        ' key, not the requested id.
        Web.HttpContext.Current.Session(sSessionKey) = sKey
        Debug.Assert(SubstringCount(sKey, "~") >= 1)
        ' Callers learn the session key actually used, which after a fallback is the
        ' administrator's.
        sKey_out = sSessionKey
        Return sKey
    End Function

End Module
