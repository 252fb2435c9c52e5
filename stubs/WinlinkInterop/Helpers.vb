' Replacement for the interop library's helper classes (JSON writer, challenge answer, support
' file): a small working stand-in, not the real library. Only the members the program uses.
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text

Namespace WinlinkInterop

    ' Writes the public fields and properties of an object as one JSON object.
    Public Class JsonSerializer(Of T)
        Public Shared Function Serialize(ByVal objValue As T) As String
            If objValue Is Nothing Then Return "null"
            Dim sbJson As New StringBuilder("{")
            Dim strSep As String = ""
            For Each objMember As MemberInfo In GetType(T).GetMembers(BindingFlags.Public Or BindingFlags.Instance)
                Dim objItem As Object
                If TypeOf objMember Is FieldInfo Then
                    objItem = DirectCast(objMember, FieldInfo).GetValue(objValue)
                ElseIf TypeOf objMember Is PropertyInfo AndAlso DirectCast(objMember, PropertyInfo).CanRead AndAlso
                        DirectCast(objMember, PropertyInfo).GetIndexParameters().Length = 0 Then
                    objItem = DirectCast(objMember, PropertyInfo).GetValue(objValue, Nothing)
                Else
                    Continue For
                End If
                sbJson.Append(strSep).Append(JsonString(objMember.Name)).Append(":").Append(JsonValue(objItem))
                strSep = ","
            Next
            Return sbJson.Append("}").ToString()
        End Function

        Private Shared Function JsonValue(ByVal objItem As Object) As String
            If objItem Is Nothing Then Return "null"
            If TypeOf objItem Is Boolean Then Return If(CBool(objItem), "true", "false")
            If TypeOf objItem Is DateTime Then Return JsonString(CDate(objItem).ToString("o", CultureInfo.InvariantCulture))
            If TypeOf objItem Is [Enum] Then Return JsonString(objItem.ToString())
            If TypeOf objItem Is Double Then Return CDbl(objItem).ToString("R", CultureInfo.InvariantCulture)
            If TypeOf objItem Is Single OrElse TypeOf objItem Is Decimal OrElse TypeOf objItem Is Integer OrElse
               TypeOf objItem Is Long OrElse TypeOf objItem Is Short OrElse TypeOf objItem Is Byte Then
                Return Convert.ToString(objItem, CultureInfo.InvariantCulture)
            End If
            Return JsonString(objItem.ToString())
        End Function

        Private Shared Function JsonString(ByVal strText As String) As String
            Dim sbText As New StringBuilder("""")
            For Each chrX As Char In strText
                Select Case chrX
                    Case """"c : sbText.Append("\""")
                    Case "\"c : sbText.Append("\\")
                    Case ChrW(10) : sbText.Append("\n")
                    Case ChrW(13) : sbText.Append("\r")
                    Case ChrW(9) : sbText.Append("\t")
                    Case Else
                        If AscW(chrX) < 32 Then sbText.Append("\u" & AscW(chrX).ToString("x4")) Else sbText.Append(chrX)
                End Select
            Next
            Return sbText.Append("""").ToString()
        End Function
    End Class

    ' The answer to a CMS sign-in challenge (";SQ: n"); the CMS stand-in checks it with the same function.
    Public Class WinlinkAuth
        ' A ten-digit number from SHA-256 of the challenge and the upper-cased password.
        Public Shared Function ChallengedPassword(ByVal strChallenge As String, ByVal strPassword As String) As Long
            Dim bytHash() As Byte
            Using objSha As SHA256 = SHA256.Create()
                bytHash = objSha.ComputeHash(Encoding.UTF8.GetBytes(strChallenge.Trim() & ":" & If(strPassword, "").ToUpperInvariant()))
            End Using
            Return CLng(BitConverter.ToUInt64(bytHash, 0) Mod 10000000000UL)
        End Function
    End Class

    ' Unpacks the support zip into the folder it lies in (the program's folder), overwriting files.
    Public Class FileSupport
        Public Sub ProcessSupportFile(ByVal strZipFile As String)
            Dim strFolder As String = Path.GetDirectoryName(Path.GetFullPath(strZipFile))
            Using objZip As ZipArchive = ZipFile.OpenRead(strZipFile)
                For Each objEntry As ZipArchiveEntry In objZip.Entries
                    Dim strTarget As String = Path.Combine(strFolder, objEntry.FullName)
                    If objEntry.Name = "" Then
                        Directory.CreateDirectory(strTarget)
                    Else
                        Directory.CreateDirectory(Path.GetDirectoryName(strTarget))
                        objEntry.ExtractToFile(strTarget, True)
                    End If
                Next
            End Using
        End Sub
    End Class

End Namespace
