''' <summary>
''' Loads an XML configuration file once at construction and copies each `add` entry under
''' configuration/appSettings into a private field. The fields are exposed as read/write properties.
''' Those properties only change memory until WriteAllAttributesToXml copies a chosen set of fields
''' back into the same loaded document and saves it over the file. The Access and MS SQL connection
''' strings are built lazily on first read from the other fields and then cached. After that, later
''' changes to their parts are not reflected until the cached string is set back to empty.
''' </summary>
Public Class CConfig

    'used DB
    Private m_bMsSqlCurrent As Boolean
    Private m_sMsSqlServer As String
    Private m_sMsSqlLogin As String
    Private m_sMsSqlPassword As String
    Private m_sMsSqlDb As String
    Private m_bExpressEdition As Boolean
    Private m_sMsSqlConnectionString As String

    Private m_sAccessDb As String
    Private m_sAccessLogin As String
    Private m_sAccessPassword As String

    Private m_sConnectionString As String

    'app settings
    Private m_bDebugMode As Boolean
    ''' <summary>
    ''' Kept as 20 when the file has no SessionTimeout key; the SessionTimeout getter also turns a
    ''' stored 0 back into 20.
    ''' </summary>
    Private m_iSessionTimeout As Integer = 20
    Private m_sEmailAddress As String
    Private m_sSmtpServer As String
    Private m_sSmtpLogin As String
    Private m_sSmtpPassword As String
    Private m_iSmtpPort As Integer
    Private m_bSmtpUseSsl As Boolean
    Private m_sProxyServer As String
    Private m_iEmailAccountID As Integer
    Private m_sAppLicense As String

    Private m_sConfigFile As String
    ''' <summary>
    ''' Held for the object's lifetime so WriteAttributeToXml edits the same node tree that was read
    ''' at construction, keeping every other node of the file unchanged on save.
    ''' </summary>
    Private oXmlDocument As System.Xml.XmlDocument

    Sub New(ByVal sConfigFile As String)
        m_sConfigFile = sConfigFile
        oXmlDocument = New System.Xml.XmlDocument
        ' Load throws if the file is missing or is not well-formed XML, so no instance is created
        ' in that case.
        oXmlDocument.Load(m_sConfigFile)

        ' Runs before any property can be used, so every field starts from the file's value or its
        ' declared default.
        ReadAllAttributesFromXml(oXmlDocument)
    End Sub

#Region "Properties"
    Property DebugMode() As Boolean
        Get
            Return m_bDebugMode
        End Get
        Set(ByVal value As Boolean)
            If m_bDebugMode <> value Then m_bDebugMode = value
        End Set
    End Property

    Property SessionTimeout() As Integer
        Get
            ' A value that Val reads as 0, such as "abc" or "0", is replaced here, so
            ' SessionTimeout never returns 0; a negative value is returned as it is.
            If m_iSessionTimeout = 0 Then m_iSessionTimeout = 20
            Return m_iSessionTimeout
        End Get
        Set(ByVal value As Integer)
            m_iSessionTimeout = value
        End Set
    End Property

    Property MsSqlCurrent() As Boolean
        Get
            Return m_bMsSqlCurrent
        End Get
        Set(ByVal value As Boolean)
            If m_bMsSqlCurrent <> value Then m_bMsSqlCurrent = value
        End Set
    End Property

    Property AccessDb() As String
        Get
            Return m_sAccessDb
        End Get
        Set(ByVal value As String)
            If m_sAccessDb <> value Then m_sAccessDb = value
        End Set
    End Property
    Property AccessLogin() As String
        Get
            Return m_sAccessLogin
        End Get
        Set(ByVal value As String)
            If m_sAccessLogin <> value Then m_sAccessLogin = value
        End Set
    End Property
    Property AccessPassword() As String
        Get
            Return m_sAccessPassword
        End Get
        Set(ByVal value As String)
            If m_sAccessPassword <> value Then m_sAccessPassword = value
        End Set
    End Property

    Property ConnectionString() As String
        Get
            Dim bFound As Boolean
            ' In VB a String compared with "" is also equal when it is Nothing, so the string is
            ' built when the file gave no ConnectionString or an empty one. Otherwise the stored
            ' value is returned unchanged.
            If m_sConnectionString = "" Then
                Dim sTmpDb As String

                ' Only when IxbeVex.MFiles.IsShortFileName accepts the stored AccessDb is the
                ' session consulted; any other path is used as is.
                If IxbeVex.MFiles.IsShortFileName(m_sAccessDb) AndAlso Not bFound Then
                    ' Reading the session here needs a current HTTP request with session state;
                    ' outside one, HttpContext.Current is Nothing and this line throws.
                    sTmpDb = System.Web.HttpContext.Current.Session("AccessDb")
                    If IxbeVex.MFiles.FileExists(sTmpDb) Then
                        ' The session path replaces the field itself, so AccessDb reads back the
                        ' new path afterwards and WriteAllAttributesToXml would save it.
                        m_sAccessDb = sTmpDb
                        bFound = True
                    End If
                End If

                ' Example: AccessDb "C:\d\shop.mdb" gives "Provider=Microsoft.Jet.OLEDB.4.0;data
                ' source=C:\d\shop.mdb", which is cached for every later read.
                m_sConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;data source=" & m_sAccessDb
            End If
            Return m_sConnectionString
        End Get
        Set(ByVal value As String)
            m_sConnectionString = value
        End Set
    End Property

    Property MsSqlConnectionString() As String
        Get
            ' Built from the five MsSql fields only when the file gave no string. Setting
            ' MsSqlServer, MsSqlDb, MsSqlLogin, MsSqlPassword or ExpressEdition after the first
            ' read does not rebuild it unless this property is first set to "".
            If m_sMsSqlConnectionString = "" Then
                m_sMsSqlConnectionString = MSqlServer.BuildMsSqlConnectionString( _
                    m_sMsSqlServer, m_sMsSqlDb, m_sMsSqlLogin, m_sMsSqlPassword, m_bExpressEdition)
            End If
            Return m_sMsSqlConnectionString
        End Get
        Set(ByVal value As String)
            If m_sMsSqlConnectionString <> value Then m_sMsSqlConnectionString = value
        End Set
    End Property

    Property MsSqlServer() As String
        Get
            Return m_sMsSqlServer
        End Get
        Set(ByVal value As String)
            If m_sMsSqlServer <> value Then m_sMsSqlServer = value
        End Set
    End Property

    Property MsSqlDb() As String
        Get
            Return m_sMsSqlDb
        End Get
        Set(ByVal value As String)
            If m_sMsSqlDb <> value Then m_sMsSqlDb = value
        End Set
    End Property

    Property MsSqlLogin() As String
        Get
            Return m_sMsSqlLogin
        End Get
        Set(ByVal value As String)
            If m_sMsSqlLogin <> value Then m_sMsSqlLogin = value
        End Set
    End Property

    Property MsSqlPassword() As String
        Get
            Return m_sMsSqlPassword
        End Get
        Set(ByVal value As String)
            If m_sMsSqlPassword <> value Then m_sMsSqlPassword = value
        End Set
    End Property

    Property ExpressEdition() As Boolean
        Get
            Return m_bExpressEdition
        End Get
        Set(ByVal value As Boolean)
            If m_bExpressEdition <> value Then m_bExpressEdition = value
        End Set
    End Property
    Property SmtpServer() As String
        Get
            Return m_sSmtpServer
        End Get
        Set(ByVal value As String)
            If m_sSmtpServer <> value Then m_sSmtpServer = value
        End Set
    End Property

    Property SmtpLogin() As String
        Get
            Return m_sSmtpLogin
        End Get
        Set(ByVal value As String)
            If m_sSmtpLogin <> value Then m_sSmtpLogin = value
        End Set
    End Property

    Property SmtpPassword() As String
        Get
            Return m_sSmtpPassword
        End Get
        Set(ByVal value As String)
            If m_sSmtpPassword <> value Then m_sSmtpPassword = value
        End Set
    End Property

    Property SmtpPort() As Integer
        Get
            Return m_iSmtpPort
        End Get
        Set(ByVal value As Integer)
            If m_iSmtpPort <> value Then m_iSmtpPort = value
        End Set
    End Property

    Property SmtpUseSsl() As Boolean
        Get
            Return m_bSmtpUseSsl
        End Get
        Set(ByVal value As Boolean)
            If m_bSmtpUseSsl <> value Then m_bSmtpUseSsl = value
        End Set
    End Property

    Property ProxyServer() As String
        Get
            Return m_sProxyServer
        End Get
        Set(ByVal value As String)
            If m_sProxyServer <> value Then m_sProxyServer = value
        End Set
    End Property

    Property AppLicense() As String
        Get
            Return m_sAppLicense
        End Get
        Set(ByVal value As String)
            If m_sAppLicense <> value Then m_sAppLicense = value
        End Set
    End Property

    Property EmailAddress() As String
        Get
            Return m_sEmailAddress
        End Get
        Set(ByVal value As String)
            If m_sEmailAddress <> value Then m_sEmailAddress = value
        End Set
    End Property

    Property EmailAccountID() As Integer
        Get
            Return m_iEmailAccountID
        End Get
        Set(ByVal value As Integer)
            If m_iEmailAccountID <> value Then m_iEmailAccountID = value
        End Set
    End Property
#End Region

#Region "Xml Reading/Writing"
    Public Sub WriteAllAttributesToXml()
        ' A failing write stops here and the error reaches the caller; keys written before it stay
        ' saved in the file.
        On Error GoTo 0
        ' CInt(True) is -1 in VB, so Math.Abs stores True as "1" and False as "0".
        WriteAttributeToXml("MsSqlCurrent", Math.Abs(CInt(m_bMsSqlCurrent)))
        WriteAttributeToXml("DebugMode", Math.Abs(CInt(m_bDebugMode)))

        WriteAttributeToXml("EmailAddress", m_sEmailAddress)
        WriteAttributeToXml("SmtpServer", m_sSmtpServer)
        WriteAttributeToXml("SmtpLogin", m_sSmtpLogin)
        WriteAttributeToXml("SmtpPassword", m_sSmtpPassword)
        ' Integer values reach WriteAttributeToXml through its String parameter and are stored as
        ' decimal text, e.g. 587 becomes "587".
        WriteAttributeToXml("SmtpPort", m_iSmtpPort)
        WriteAttributeToXml("SmtpUseSsl", Math.Abs(CInt(m_bSmtpUseSsl)))
        WriteAttributeToXml("ProxyServer", m_sProxyServer)
        WriteAttributeToXml("EmailAccountID", m_iEmailAccountID)
        WriteAttributeToXml("AppLicense", m_sAppLicense)

        ' Only the active database group is written; the other group's keys keep whatever the file
        ' already holds. SessionTimeout, AccessLogin and AccessPassword are written in neither
        ' branch.
        If m_bMsSqlCurrent Then
            WriteAttributeToXml("MsSqlServer", m_sMsSqlServer)
            WriteAttributeToXml("MsSqlDb", m_sMsSqlDb)
            WriteAttributeToXml("MsSqlLogin", m_sMsSqlLogin)
            WriteAttributeToXml("MsSqlPassword", m_sMsSqlPassword)
            WriteAttributeToXml("ExpressEdition", Math.Abs(CInt(m_bExpressEdition)))
            ' Writes the cached string, which holds a built value only if MsSqlConnectionString
            ' was read or set earlier.
            WriteAttributeToXml("MsSqlConnectionString", m_sMsSqlConnectionString)
        Else
            WriteAttributeToXml("AccessDb", m_sAccessDb)
            WriteAttributeToXml("ConnectionString", m_sConnectionString)
        End If
    End Sub

    Private Sub ReadAllAttributesFromXml(ByRef oXmlDocument As System.Xml.XmlDocument)
        Dim oXmlNode As System.Xml.XmlNode
        Dim sThisAttribute As String
        Dim sThisValue As Object
        ' The indexers take the first child element with each name. If either element is missing,
        ' the result is Nothing and the loop throws, which fails the constructor.
        For Each oXmlNode In oXmlDocument("configuration")("appSettings")
            ' Skips children that are not `add` elements, such as comments, `clear` or `remove`.
            If oXmlNode.Name = "add" Then
                ' Each `add` element must carry both a key and a value attribute; GetNamedItem
                ' returns Nothing for a missing one and the `.Value` access throws.
                sThisAttribute = oXmlNode.Attributes.GetNamedItem("key").Value
                sThisValue = oXmlNode.Attributes.GetNamedItem("value").Value
                ' Keys are matched case-sensitively. If a key appears twice, the later entry
                ' overwrites the earlier one.
                Select Case sThisAttribute
                    Case "MsSqlCurrent"
                        m_bMsSqlCurrent = IxbeVex.MNumbers.CBoolPS(sThisValue)
                    Case "DebugMode"
                        m_bDebugMode = IxbeVex.MNumbers.CBoolPS(sThisValue)
                    Case "SessionTimeout"
                        ' Val reads leading digits and ignores the rest: "30min" gives 30 and ""
                        ' gives 0.
                        m_iSessionTimeout = Val(sThisValue)
                    Case "MsSqlServer"
                        m_sMsSqlServer = sThisValue
                    Case "MsSqlLogin"
                        m_sMsSqlLogin = sThisValue
                    Case "MsSqlPassword"
                        m_sMsSqlPassword = sThisValue
                    Case "MsSqlDb"
                        m_sMsSqlDb = sThisValue
                    Case "ExpressEdition"
                        m_bExpressEdition = IxbeVex.MNumbers.CBoolPS(sThisValue)
                    Case "MsSqlConnectionString"
                        m_sMsSqlConnectionString = sThisValue
                    Case "AccessDb"
                        m_sAccessDb = sThisValue
                    Case "AccessLogin"
                        m_sAccessLogin = sThisValue
                    Case "AccessPassword"
                        m_sAccessPassword = sThisValue
                    Case "ConnectionString"
                        m_sConnectionString = sThisValue
                    Case "EmailAddress"
                        m_sEmailAddress = sThisValue
                    Case "SmtpServer"
                        m_sSmtpServer = sThisValue
                    Case "SmtpLogin"
                        m_sSmtpLogin = sThisValue
                    Case "SmtpPassword"
                        m_sSmtpPassword = sThisValue
                    Case "SmtpPort"
                        m_iSmtpPort = Val(sThisValue)
                    Case "SmtpUseSsl"
                        m_bSmtpUseSsl = IxbeVex.MNumbers.CBoolPS(sThisValue)
                    Case "ProxyServer"
                        m_sProxyServer = sThisValue
                    Case "EmailAccountID"
                        m_iEmailAccountID = Val(sThisValue)
                    Case "AppLicense"
                        m_sAppLicense = sThisValue
                    ' An unknown key stops only debug builds; in release builds it is ignored and
                    ' no field changes.
                    Case Else
                        Debug.Assert(False)
                End Select
            End If
        Next
    End Sub

    Private Sub WriteAttributeToXml(ByVal sAttributeName As String, ByVal sValue As String)
        Dim blnReturn As Boolean
        Dim oXmlNode As System.Xml.XmlNode
        Dim sThisAttribute As String
        ' Updates every `add` entry whose key matches, not just the first. A key that is absent
        ' from the file is not added, so its value is silently not saved.
        For Each oXmlNode In oXmlDocument("configuration")("appSettings")
            If oXmlNode.Name = "add" Then
                sThisAttribute = ""
                sThisAttribute = oXmlNode.Attributes.GetNamedItem("key").Value
                If sThisAttribute = sAttributeName Then
                    oXmlNode.Attributes.GetNamedItem("value").Value = sValue
                    blnReturn = True
                End If
            End If
        Next
        ' The whole document is saved on every call, even when no key matched.
        ' WriteAllAttributesToXml therefore rewrites the file once per key it writes.
        oXmlDocument.Save(m_sConfigFile)
    End Sub
#End Region

End Class
