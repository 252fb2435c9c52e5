' Replacement for the web services behind the interop library: a small working stand-in, not the
' real library. Keeps the records (settings, accounts, sysop, channel, version and watch records)
' in one XML file on this machine: the path in WINLINK_STANDIN_DATA, or else
' <local application data>/WinlinkStandIn/WinlinkStandIn.xml. An account is one line:
'   <Account Callsign="W1ABC" Password="secret" GatewayAccess="true" />
Imports System.IO
Imports System.Xml.Linq

Namespace WinlinkInterop

    Public Class ServiceData
        Private Shared ReadOnly objLock As New Object

        Public Shared ReadOnly Property DataFile As String
            Get
                Dim strPath As String = Environment.GetEnvironmentVariable("WINLINK_STANDIN_DATA")
                If String.IsNullOrEmpty(strPath) Then
                    strPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "WinlinkStandIn", "WinlinkStandIn.xml")
                End If
                Return strPath
            End Get
        End Property

        ' Reads the file, creating it with the default settings when it does not exist.
        Public Shared Function Load() As XDocument
            SyncLock objLock
                Dim strPath As String = DataFile
                If Not File.Exists(strPath) Then
                    Dim objNew As New XDocument(New XElement("WinlinkStandIn",
                        New XElement("Settings", New XAttribute("CMSName", "CMS stand-in"),
                                     New XAttribute("CMSHost", "127.0.0.1"), New XAttribute("CMSPort", "8773"),
                                     New XAttribute("TestCMSHost", "127.0.0.1"), New XAttribute("TestCMSPort", "8773"))))
                    Save(objNew)
                End If
                Return XDocument.Load(strPath)
            End SyncLock
        End Function

        Public Shared Sub Save(ByVal objDoc As XDocument)
            SyncLock objLock
                Dim strFolder As String = Path.GetDirectoryName(Path.GetFullPath(DataFile))
                Directory.CreateDirectory(strFolder)
                objDoc.Save(DataFile)
            End SyncLock
        End Sub

        ' A value of the Settings element.
        Public Shared Function Setting(ByVal strName As String, ByVal strDefault As String) As String
            Dim objSettings As XElement = Load().Root.Element("Settings")
            If objSettings Is Nothing OrElse objSettings.Attribute(strName) Is Nothing Then Return strDefault
            Return objSettings.Attribute(strName).Value
        End Function

        ' The first element of this kind whose attributes match all the given name/value pairs (case-insensitive).
        Public Shared Function Find(ByVal objDoc As XDocument, ByVal strKind As String, ParamArray strPairs() As String) As XElement
            Return FindAll(objDoc, strKind, strPairs).FirstOrDefault()
        End Function

        Public Shared Function FindAll(ByVal objDoc As XDocument, ByVal strKind As String, ParamArray strPairs() As String) As List(Of XElement)
            Dim lstFound As New List(Of XElement)
            For Each objElement As XElement In objDoc.Root.Elements(strKind)
                Dim blnMatch As Boolean = True
                For intPair As Integer = 0 To strPairs.Length - 2 Step 2
                    Dim strValue As String = If(objElement.Attribute(strPairs(intPair)) Is Nothing, "", objElement.Attribute(strPairs(intPair)).Value)
                    If Not String.Equals(strValue, strPairs(intPair + 1), StringComparison.OrdinalIgnoreCase) Then blnMatch = False
                Next
                If blnMatch Then lstFound.Add(objElement)
            Next
            Return lstFound
        End Function

        ' The account of a callsign (any SSID removed), or Nothing.
        Public Shared Function Account(ByVal objDoc As XDocument, ByVal strCallsign As String) As XElement
            Return Find(objDoc, "Account", "Callsign", BaseCall(strCallsign))
        End Function

        ' True when the account exists and its password matches (case-insensitive).
        Public Shared Function PasswordMatches(ByVal objDoc As XDocument, ByVal strCallsign As String, ByVal strPassword As String) As Boolean
            Dim objAccount As XElement = Account(objDoc, strCallsign)
            If objAccount Is Nothing Then Return False
            Dim strStored As String = CStr(objAccount.Attribute("Password"))
            Return Not String.IsNullOrEmpty(strStored) AndAlso String.Equals(strStored, strPassword, StringComparison.OrdinalIgnoreCase)
        End Function

        Public Shared Function BaseCall(ByVal strCallsign As String) As String
            Dim strCall As String = If(strCallsign, "").Trim().ToUpperInvariant()
            If strCall.Contains("-") Then strCall = strCall.Substring(0, strCall.IndexOf("-"c))
            Return strCall
        End Function
    End Class

End Namespace
