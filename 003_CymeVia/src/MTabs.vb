Imports IxbeVex

Public Module MTabs

    ''' <summary>
    ''' Layout records are separated by "~" and fields by "|". With bWithCaptions each record
    ''' becomes name|caption|flag. sKey_out receives the session key the result was cached under.
    ''' </summary>
    Public Function ReadTabsLine(ByVal sUserIdOrRole As String, Optional ByVal bWithCaptions As Boolean = False, Optional ByRef sKey_out As String = "") As String
        On Error Resume Next
        sKey_out = ""

        Dim s As String
        Dim v As String

        Dim iCount As Integer

        Dim bAdd As Boolean
        Dim bChecked As Boolean

        Dim dtSets As DataTable
        Dim a As String
        Dim b As String

        Dim l As Integer
        Dim c() As String
        Dim d() As String

        Dim sTabs As String
        Dim sCaption As String


        Dim u As String
        Dim f As String
        Dim u_Role As String

        Dim sKey As String
        '
        Dim sAllTabs As String = ""
        Dim sAllCaptions As String = ""
        '
        Dim bPermByRoles As Boolean
        bPermByRoles = Web.HttpContext.Current.Session("PermissionsByRoles")

        If sUserIdOrRole = "" Then sUserIdOrRole = CDb.UserID
        If sUserIdOrRole = "AdminUserID" Then sUserIdOrRole = CDb.AdminUserID
        u_Role = CDb.UserIdentifierOrRole

        u = sUserIdOrRole & ".Tabs"
        ' A cached layout is returned unchanged, so bWithCaptions has no effect here and sKey_out
        ' stays empty.
        If Web.HttpContext.Current.Session(u) > "" Then
            sKey = Web.HttpContext.Current.Session(u)
            f = BeforeTilda(sKey)
            b = SubstringCount(f, "|")
            Return sKey
        End If


        a = u
        b = ""

        sKey = CDb.ReadDbSetting(a, b)

        ' Fall back to the administrator's layout and copy it into the requested id's own setting.
        If sKey = "" Then
            u = CDb.AdminUserID & ".Tabs"
            a = u
            b = ""
            sKey = CDb.ReadDbSetting(a, b)
            bAdd = (sKey > "")
        End If

        If sKey = "" Then
            ' Default layout: the single tab qdfMain with flag 1.
            sKey = "qdfMain|1"
            bAdd = True
        End If

        If (bAdd) Then
            CDb.WriteDbSetting(sUserIdOrRole & ".Tabs", sKey)
        End If

        ' Records stored one per line are normalised to "~" separators.
        If Contains(sKey, vbCr, True) Then sKey = Replace(sKey, vbCr, "~")

        If bWithCaptions And sKey > "" Then
            ' First pass collects every "<tab>.Caption" name so all captions come from one query;
            ' "a|1~b|0" yields 'a.Caption', 'b.Caption'.
            c = Split(sKey, "~")
            l = UBound(c)
            For iCount = 0 To l
                v = c(iCount)
                d = Split(v, "|")
                sTabs = d(0)
                If sAllCaptions > "" Then sAllCaptions = sAllCaptions & ", "
                sAllCaptions = sAllCaptions & Quotes(sTabs & ".Caption", "'", False, True, "", False)
            Next
            Debug.Assert(sAllCaptions >= "")

            s = "SELECT * FROM tblSettings WHERE SettingName IN (" & sAllCaptions & ")"
            Dim iRecAff As Integer
            dtSets = GetDataTableBySql(s, Nothing, Nothing, False, False, False, Nothing, "", "", "", iRecAff)

            c = Split(sKey, "~")
            l = UBound(c)
            For iCount = 0 To l
                sCaption = ""
                v = c(iCount)
                If Contains(sAllTabs, v, False) Then
                    Debug.Assert(True)
                Else
                    d = Split(v, "|")
                    sTabs = d(0)
                    ' Each record needs a second field that converts to Boolean; the caption is
                    ' the SettingValue stored under "<tab>.Caption".
                    bChecked = d(1)
                    sCaption = FindValue(dtSets, sTabs & ".Caption", "", "SettingName", "SettingValue")
                    v = sTabs & "|" & sCaption & "|" & MyAbs(bChecked)
                    c(iCount) = v
                End If
                sAllTabs = sAllTabs & IIf(sAllTabs > "", "~", "") & v
            Next
            sKey = Join(c, "~")
        End If

        Debug.Assert(Contains(sKey, "~", False))

        f = BeforeTilda(sKey)
        b = SubstringCount(f, "|")
        Debug.Assert(b = 2)
        Debug.Assert(u > "")
        ' After a fallback u holds the administrator's key, so the result is cached under that
        ' key, not the requested id.
        Web.HttpContext.Current.Session(u) = sKey
        Debug.Assert(SubstringCount(sKey, "~") >= 1)
        sKey_out = u
        Return sKey
    End Function

End Module
