' Decides whether a type may be used by looking for a key in a licence file that sits next to the
' type's assembly. GetLicense builds the file path with the shared combiner delegate, which the
' static constructor points at Path.Combine before any call. It then hands the path to
' LicenseFileReader. The reader parses the whole file in its constructor into LicenseBlock
' sections of LicenseLine key/value pairs, attaching buffered comment lines to each, and GetValue
' then searches them. A non-empty key becomes a ProviderLicense.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions


Partial Friend Class LicenseProviderForMuPAL
    Inherits LicenseProvider

    ''' <summary>
    ''' Filled only by DelegateHolder.Initialize. The runtime runs the static constructor before the
    ''' first instance or shared member is used, so it is set before GetLicense calls it.
    ''' </summary>
    Private Shared combiner As Containers.DelegateGroup.DelegateHolder.StringCombiner

    Shared Sub New()
        Containers.DelegateGroup.DelegateHolder.Initialize()
    End Sub

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Grants a license when the licence file beside the library holds a key in the section
    ''' named after the licensed type, and refuses otherwise. The refusal is shown in a
    ''' message box at design time only.
    ''' </summary>
    Public Overrides Function GetLicense(ByVal context As LicenseContext, ByVal type As Type, ByVal instance As Object, ByVal allowExceptions As Boolean) As License
        Dim key As String = Nothing
        ' A missing file, a reserved path or an invalid section name makes the reader throw. The
        ' empty handler leaves key as Nothing, so each of these ends in refusal.
        Try
            ' For a type named MuPAL loaded from lib\MuPAL.dll this gives lib\MuPAL.lic, and the
            ' next line reads the Key line of the section named MuPAL.
            Dim licenseFilePath As String = combiner(Path.GetDirectoryName(type.Assembly.Location), type.Name & ".lic")
            key = New LicenseFile.LicenseFileReader(licenseFilePath).GetValue(type.Name, "Key")
        Catch ex As Exception
        End Try
        If Not String.IsNullOrEmpty(key) Then
            Return New ProviderLicense(Me, key)
        End If
        ' When the caller asked for no exceptions, Nothing alone signals refusal and no dialog is
        ' shown.
        If Not allowExceptions Then
            Return Nothing
        End If
        Dim refusal As New LicenseException(type, instance, "No valid license for " & type.FullName & " was found.")
        ' At design time the refusal is also shown to the user; at run time it is only thrown.
        If context.UsageMode = LicenseUsageMode.Designtime Then
            Call New MessageDialog(refusal.Message).Show()
        End If
        Throw refusal
    End Function

    Friend NotInheritable Class Containers

        Public Sub New()
        End Sub

        Friend NotInheritable Class StateGroup

            Public Sub New()
            End Sub

            Friend NotInheritable Class StateMarker

                Public Sub New()
                End Sub

            End Class

        End Class

        Friend NotInheritable Class DelegateGroup

            Public Sub New()
            End Sub

            Friend NotInheritable Class DelegateHolder

                Public Sub New()
                End Sub

                ''' <summary>
                ''' Its signature matches Path.Combine(String, String), so AddressOf in Initialize
                ''' binds that two-argument overload.
                ''' </summary>
                Public Delegate Function StringCombiner(ByVal first As String, ByVal second As String) As String

                ''' <summary>
                ''' Points the provider's combiner at Path.Combine.
                ''' </summary>
                Friend Shared Sub Initialize()
                    combiner = AddressOf Path.Combine
                End Sub

            End Class

        End Class

    End Class

    Friend Class LicenseFile

        Public Sub New()
        End Sub

        Partial Friend NotInheritable Class LicenseFileReader
            ''' <summary>
            ''' Sections in file order. GetValue scans them in this order, so an earlier section
            ''' with a matching name and key wins over later duplicates.
            ''' </summary>
            Private sectionBlocks As ArrayList
            ''' <summary>
            ''' Built once and shared by every reader. A match must supply the group named by
            ''' GetSectionGroupName.
            ''' </summary>
            Private Shared sectionRegex As Regex
            Private fileWriteTime As DateTime
            Private filePath As String
            Private statusFlag As Boolean
            Private extraValue As String
            Private optionFlag As Boolean

            Shared Sub New()
                sectionRegex = New Regex(GetSectionPattern())
            End Sub

            ''' <summary>
            ''' Parses in one pass. Comment lines are buffered, a header line starts a new
            ''' LicenseBlock that takes the buffered comments, and each later non-header line
            ''' becomes a LicenseLine in the current block.
            ''' </summary>
            Public Sub New(ByVal fileName As String)
                Dim licenseFileInfo As New FileInfo(fileName)
                sectionBlocks = New ArrayList()
                Dim windowsDirectory As String
                Try
                    windowsDirectory = Directory.GetParent(Environment.SystemDirectory).FullName
                    If String.Compare(licenseFileInfo.FullName, windowsDirectory & GetReservedFileName(), GetFlag(50) <> 0, CultureInfo.CurrentCulture) = GetNumber(52) OrElse String.Compare(licenseFileInfo.FullName, windowsDirectory & GetOtherReservedFileName(), GetFlag(13) <> 0, CultureInfo.CurrentCulture) = GetNumber(24) Then
                        Throw New Exception(GetReservedFileMessage())
                    End If
                Catch ex As Exception
                    If LCase(licenseFileInfo.FullName).EndsWith(GetOtherReservedFileName()) Or LCase(licenseFileInfo.FullName).EndsWith(GetReservedFileName()) Then
                        Throw New Exception(GetReservedFileMessage())
                    End If
                End Try
                ' FileInfo gives the absolute path, so a relative name is resolved against the
                ' current directory.
                filePath = licenseFileInfo.FullName
                Dim comments As ArrayList
                Dim reader As StreamReader
                Dim line As String
                Dim headerMatch As Match
                Dim lockTarget As Regex
                Dim block As LicenseBlock = Nothing
                If licenseFileInfo.Exists Then
                    reader = New StreamReader(filePath)
                    fileWriteTime = licenseFileInfo.LastWriteTime
                    comments = New ArrayList()
                    Do
                        line = reader.ReadLine()
                        ' And evaluates both sides, and Trim of Nothing yields an empty string, so
                        ' the null line at end of file does not throw here.
                        If Not (If(line Is Nothing, 1, 0) = GetNumber(52) And Trim(line).Length = GetNumber(34)) Then
                            If line Is Nothing Then
                                reader.Close()
                                Return
                            End If
                            If line.TrimStart(New Char(GetNumber(51) - 1) {}).StartsWith(GetCommentPrefix()) Then
                                comments.Add(line)
                            Else
                                lockTarget = sectionRegex
                                Dim currentLine As LicenseLine
                                ' Matches on the shared regex run under a lock on that regex, so
                                ' readers on different threads match one at a time.
                                SyncLock lockTarget
                                    headerMatch = sectionRegex.Match(line)
                                End SyncLock
                                If headerMatch.Success Then
                                    ' The LicenseBlock constructor throws FormatException for a
                                    ' name that fails its header pattern. This call is outside the
                                    ' per-line Try, so such a name aborts the whole read.
                                    block = New LicenseBlock(headerMatch.Groups(GetSectionGroupName()).Value, CType(comments.ToArray(GetType(String)), String()))
                                    sectionBlocks.Add(block)
                                    comments.Clear()
                                ElseIf block IsNot Nothing Then
                                    currentLine = New LicenseLine()
                                    ' Parse and SetValue throw before SetComments runs, so a
                                    ' rejected line is dropped but its comments stay buffered for
                                    ' the next accepted line.
                                    Try
                                        currentLine.Parse(line)
                                        If comments.Count <> GetNumber(5) Then
                                            currentLine.SetComments(CType(comments.ToArray(GetType(String)), String()))
                                            comments.Clear()
                                        End If
                                        block.GetLines().Add(currentLine)
                                    Catch lineError As Exception
                                    End Try
                                End If
                            End If
                        End If
                    Loop
                End If
                ' Reached only when the file does not exist, because the read loop leaves only by
                ' returning at end of file or by an exception.
                Throw New Exception()
            End Sub

            ''' <summary>
            ''' Returns the value of the key line named keyName in the section named
            ''' sectionName, or Nothing when there is none.
            ''' </summary>
            Public Function GetValue(ByVal sectionName As String, ByVal keyName As String) As String
                ' Sections that share a name are searched in file order, so a later one is
                ' consulted only when earlier ones lack the key. Within a section the first
                ' matching line wins.
                For Each block As LicenseBlock In sectionBlocks
                    If block.GetName() = sectionName Then
                        For Each keyLine As LicenseLine In block.GetLines()
                            If keyLine.GetKey() = keyName Then
                                Return keyLine.GetValue()
                            End If
                        Next
                    End If
                Next
                Return Nothing
            End Function
        End Class

        Partial Friend NotInheritable Class LicenseLine
            Private commentLines As String()
            Private keyText As String
            Private valueText As String
            ''' <summary>
            ''' Both patterns are built once and shared. SetKey and SetValue reject text that fails
            ''' them.
            ''' </summary>
            Private Shared keyRegex As Regex
            Private Shared valueRegex As Regex

            Shared Sub New()
                keyRegex = New Regex(GetKeyPattern())
                valueRegex = New Regex(GetValuePattern())
            End Sub

            Public Sub New()
            End Sub

            ''' <summary>
            ''' The key is validated before the value, so an invalid key throws without the value
            ''' being tested.
            ''' </summary>
            Public Sub New(ByVal key As String, ByVal value As String, ByVal comments As String())
                Me.SetComments(comments)
                Me.SetKey(key)
                Me.SetValue(value)
            End Sub

            ''' <summary>
            ''' Splits a key line at its first "=" into key and value.
            ''' </summary>
            Public Sub Parse(ByVal line As String)
                ' Only the first "=" splits the line: "a = b=c" gives key "a" and value "b=c",
                ' each trimmed before validation.
                Dim separator As Integer = line.IndexOf("="c)
                If separator < 0 Then
                    Throw New FormatException("No '=' in license line: " & line)
                End If
                Me.SetKey(line.Substring(0, separator).Trim())
                Me.SetValue(line.Substring(separator + 1).Trim())
            End Sub

            Public Sub SetComments(ByVal comments As String())
                commentLines = comments
            End Sub

            Public Sub SetKey(ByVal key As String)
                If Not keyRegex.IsMatch(key) Then
                    Throw New FormatException("Invalid license key name: " & key)
                End If
                keyText = key
            End Sub

            Public Sub SetValue(ByVal value As String)
                If Not valueRegex.IsMatch(value) Then
                    Throw New FormatException("Invalid license value: " & value)
                End If
                valueText = value
            End Sub

            Public Function GetKey() As String
                Return keyText
            End Function

            Public Function GetValue() As String
                Return valueText
            End Function
        End Class

        Partial Friend NotInheritable Class LicenseBlock
            Private commentLines As String()
            Private blockName As String
            ''' <summary>
            ''' GetLines returns this list itself, so the reader adds parsed lines straight into it.
            ''' </summary>
            Private lines As ArrayList
            Private Shared headerRegex As Regex

            Shared Sub New()
                headerRegex = New Regex(GetHeaderPattern())
            End Sub

            Public Sub New(ByVal name As String, ByVal comments As String())
                lines = New ArrayList()
                Me.SetName(name)
                Me.SetComments(comments)
            End Sub

            Public Sub SetName(ByVal name As String)
                If Not headerRegex.IsMatch(name) Then
                    Throw New FormatException("Invalid license section name: " & name)
                End If
                blockName = name
            End Sub

            Public Sub SetComments(ByVal comments As String())
                commentLines = comments
            End Sub

            Public Function GetName() As String
                Return blockName
            End Function

            Public Function GetLines() As ArrayList
                Return lines
            End Function
        End Class

    End Class

    Partial Friend NotInheritable Class ProviderLicense
        Inherits License
        ''' <summary>
        ''' The text read from the licence file, returned unchanged as LicenseKey.
        ''' </summary>
        Private keyValue As String
        Private owner As LicenseProviderForMuPAL

        Public Sub New(ByVal provider As LicenseProviderForMuPAL, ByVal key As String)
            Me.Initialize(provider, key)
        End Sub

        Private Sub Initialize(ByVal provider As LicenseProviderForMuPAL, ByVal key As String)
            owner = provider
            keyValue = key
        End Sub

        Public Overrides ReadOnly Property LicenseKey As String
            Get
                Return keyValue
            End Get
        End Property

        Public Overrides Sub Dispose()
        End Sub

        Friend Enum LicenseState As Integer
            Disabled = 0
            Enabled = 1
        End Enum

        Friend Enum LicenseTier As Integer
            Basic = 0
            Premium = 1
        End Enum

    End Class

End Class
