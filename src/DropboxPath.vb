' Moves the Dropbox folder to a path given on the command line and rewrites the location stored in
' the client's SQLite settings database. Main checks the arguments, refuses to run while a
' DROPBOX.EXE process is found, and reads the current folder through GetDbPath. It then moves the
' folder and stores the new path with UpdateDbPath; if that write fails, the folder is moved back.
' GetDbPath and UpdateDbPath share one encoding of the config value: "V", the escaped path, a line
' feed, "p1", a line feed and ".", ASCII-encoded and stored as Base64. Every fatal condition shows
' a message box and ends the process with End.
Imports System.Data.SQLite
Imports System.IO

Public Module DropboxPath

    ''' <summary>
    ''' Entry point. GetCommandLineArgs puts the executable path at index 0, so the new folder is
    ''' args(1) and the optional settings file is args(2).
    ''' </summary>
    Public Sub Main()
        Main(Environment.GetCommandLineArgs())
    End Sub

    Private Sub Main(ByVal args() As String)
        ' Die unless called with at least one parameter
        If args.Length < 2 Then
            MsgBox("DropboxPath.exe must be run with a command line parameter:" & _
            vbCrLf & vbCrLf & _
            "Available options:" & vbCrLf & _
            "    DropboxPath.exe ""C:\Path\To\New\Dropbox""" & vbCrLf & _
            "    DropboxPath.exe ""C:\Path\To\New\Dropbox"" ""C:\Path\To\Settings\dropbox.db""", _
            MsgBoxStyle.Information, _
            "Command Line Parameter Required")
            End
        End If

        ' Die if Dropbox is running
        If IsDropboxRunning() = True Then
            MsgBox("Dropbox.exe appears to be running. Please close Dropbox and try again.", _
                   vbCritical + vbOKOnly, _
                   "DropboxPath Error")
            End
        End If

        ' These are assigned in the first Try block. Every way out of it without assigning them
        ' reaches End, so the checks after it always see set values.
        Dim strDbFile As String
        Dim strDbPath As String
        Dim strNewPath As String

        Try
            'Set database location
            If args.Length > 2 Then
                strDbFile = args(2)
            Else
                ' Default settings location under the roaming profile, used when only the new path
                ' is given.
                strDbFile = Environment.GetEnvironmentVariable("APPDATA") & "\Dropbox\dropbox.db"
            End If

            'Validate database location
            If FileExists(strDbFile) = False Then
                MsgBox("The Dropbox settings could not be located. Please make sure that Dropbox is installed properly and try again." & _
                       vbCrLf & vbCrLf & _
                       "DropboxPath will now abort.", _
                       vbCritical + vbOKOnly, _
                       "DropboxPath Error")
                End
            End If

            'Remove trailing backslash from new path
            strNewPath = args(1)
            ' Stripping trailing quotes matters because a quoted argument ending in a backslash,
            ' such as "D:\Box\", arrives as D:\Box" and becomes D:\Box here.
            strNewPath = FixPath(strNewPath)

            'Determine current path from Dropbox settings
            strDbPath = GetDbPath(strDbFile)
        Catch ex As Exception
            MsgBox("An error occurred while trying to determine the old Dropbox location. DropboxPath will now abort:" & _
                   vbCrLf & vbCrLf & _
                   ex.Message, _
                   vbCritical + vbOKOnly, _
                   "DropboxPath Error")
            End
        End Try

        'Validate current dropbox location
        If FolderExists(strDbPath) = False Then
            ' Also reached when GetDbPath returned an empty string, which it does when the stored
            ' folder is missing or reading the settings failed.
            MsgBox("Current Dropbox path not found:" & _
                   vbCrLf & vbCrLf & _
                   strDbPath & _
                   vbCrLf & vbCrLf & _
                   "If you continue to get this error, please use Dropbox to move your Dropbox to a new location and then try again." & _
                   vbCrLf & vbCrLf & _
                   "DropboxPath will now abort.", _
                   vbCritical + vbOKOnly, _
                   "DropboxPath Error")
            End
        End If

        'Validate new dropbox location
        If FolderExists(strNewPath) = True Then
            ' Stopping here leaves both the folders and the settings untouched, since nothing has
            ' been moved or written yet.
            MsgBox("The new Dropbox location already exists:" & _
                   vbCrLf & vbCrLf & _
                   strNewPath & _
                   vbCrLf & vbCrLf & _
                   "Please BACKUP and remove/rename this folder and then try again. DropboxPath will now abort.", _
                   vbCritical + vbOKOnly, _
                   "DropboxPath Error")
            End
        End If

        'Move Dropbox
        Try
            Dim di As New System.IO.DirectoryInfo(strNewPath)
            ' Creates the parent folders; if the new path is a drive root, Parent is Nothing and
            ' this throws before anything is moved. MoveDirectory copies and deletes across drives.
            Directory.CreateDirectory(di.Parent.FullName)
            FileIO.FileSystem.MoveDirectory(strDbPath, strNewPath)
        Catch ex As Exception
            MsgBox("An error occurred while trying to move your Dropbox. DropboxPath will now abort:" & _
                   vbCrLf & vbCrLf & _
                    ex.Message, _
                    vbCritical + vbOKOnly, _
                    "DropboxPath Error")
            End
        End Try

        'Update dropbox settings to reflect new location
        Try
            ' The settings are written only after the move succeeded, so a failed move never
            ' leaves them pointing at the new location.
            UpdateDbPath(strDbFile, strNewPath)
        Catch ex As Exception
            Try
                ' Moves the folder back so it again matches the unchanged settings. This happens
                ' before the message, so the message can report whether the restore worked.
                FileIO.FileSystem.MoveDirectory(strNewPath, strDbPath)
            Catch ex2 As Exception
                MsgBox("An error occurred while trying to update the Dropbox settings, and also when trying to restore your old Dropbox. DropboxPath will now abort." & _
                       vbCrLf & vbCrLf & _
                       ex.Message & vbCrLf & ex2.Message, _
                       vbCritical + vbOKOnly, _
                       "DropboxPath Error")
                End
            End Try

            MsgBox("An error occurred while trying to update the Dropbox settings. Your old Dropbox has been restored. DropboxPath will now abort:" & _
                   vbCrLf & vbCrLf & _
                   ex.Message, _
                   vbCritical + vbOKOnly, _
                   "DropboxPath Error")
            End
        End Try

    End Sub

    ''' <summary>
    ''' Returns the decoded stored path only if that folder exists, and a default profile path when
    ''' no dropbox_path row exists. Otherwise, including on any error, it returns an empty string.
    ''' </summary>
    Public Function GetDbPath(ByVal strDb As String) As String
        Dim strThisPath As String = ""

        Try

            Dim sqlClnConn As New System.Data.SQLite.SQLiteConnection()
            Dim sqlCmdConn As SQLiteCommand

            If FileExists(strDb) = False Then
                MsgBox("DropboxPath could not find the Dropbox settings. Please report this problem to the developer. DropboxPath will now abort.", _
                       MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, _
                       "DropboxPath Error")
                End
            End If

            sqlClnConn.ConnectionString = "Data Source=" + strDb + ";"
            sqlClnConn.Open()

            sqlCmdConn = sqlClnConn.CreateCommand()

            Try
                sqlCmdConn.CommandText = "SELECT value FROM config WHERE key = 'dropbox_path';"

                Dim r As SQLiteDataReader = sqlCmdConn.ExecuteReader()

                'If dropbox path is set then decrypt and return it 
                If r.HasRows = True Then
                    r.Read()
                    Dim strDecrypted As String = r.Item("value").ToString()
                    r.Close()
                    strDecrypted = ByteArrayToStr(Convert.FromBase64String(strDecrypted))
                    strDecrypted = strDecrypted.Substring(1, strDecrypted.IndexOf(vbLf) - 1)

                    strDecrypted = System.Text.RegularExpressions.Regex.Replace(strDecrypted, "\\u([0-9A-Fa-f]{4})", Function(m) ChrW(Convert.ToInt32(m.Groups(1).Value, 16)))

                    If FolderExists(strDecrypted) = False Then
                        ' Leaves strThisPath empty, so Main reports the current folder as not
                        ' found.
                        Exit Try
                    End If

                    strThisPath = strDecrypted
                Else 'If dropbox path is not set then return default
                    ' Used when the setting has never been written; Main still checks that this
                    ' folder exists.
                    strThisPath = Environment.GetEnvironmentVariable("HOMEDRIVE") & Environment.GetEnvironmentVariable("HOMEPATH") & "\My Documents\My Dropbox"
                End If
            Catch ex As Exception
                ' Errors are shown here but not rethrown, so the caller gets an empty string
                ' instead of an exception.
                MsgBox(ex.ToString)
            End Try

            sqlCmdConn.Dispose()
            sqlClnConn.Close()
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try

        Return strThisPath

    End Function

    Public Sub UpdateDbPath(ByVal strDb As String, ByVal strPath As String)
        Try

            Dim sqlCmdConn As SQLiteCommand

            ' The backslash and each character outside ASCII are written as \uXXXX.
            Dim strNewPath As String = "V" & System.Text.RegularExpressions.Regex.Replace(strPath, "[\\\u0080-\uFFFF]", Function(m) "\u" & AscW(m.Value).ToString("X4")) & vbLf & "p1" & vbLf & "."

            strNewPath = Convert.ToBase64String(StrToByteArray(strNewPath))

            Dim sqlClnConn As New System.Data.SQLite.SQLiteConnection()

            If FileExists(strDb) = False Then
                MsgBox("DropboxPath could not find the Dropbox settings. Please report this problem to the developer. DropboxPath will now abort.", _
                       MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, _
                       "DropboxPath Error")
                End
            End If

            sqlClnConn.ConnectionString = "Data Source=" + strDb + ";"
            sqlClnConn.Open()

            sqlCmdConn = sqlClnConn.CreateCommand()
            ' The parameter is bound once, so both the INSERT and the fallback UPDATE write the
            ' same encoded value.
            sqlCmdConn.Parameters.AddWithValue("@value", strNewPath)

            Try
                sqlCmdConn.CommandText = "INSERT INTO config (key, value) VALUES ('dropbox_path', @value);"
                sqlCmdConn.ExecuteNonQuery()
            Catch ex As Exception
                Try
                    ' Runs only when the INSERT threw; it overwrites the existing dropbox_path row
                    ' instead. A failure here propagates out of this method.
                    sqlCmdConn.CommandText = "UPDATE config SET value = @value WHERE key = 'dropbox_path';"
                    sqlCmdConn.ExecuteNonQuery()
                Catch ex2 As Exception
                    Throw
                End Try
            End Try


            sqlCmdConn.Dispose()
            sqlClnConn.Close()
        Catch ex As Exception
            ' Errors reach Main, which then moves the folder back to its old location.
            Throw
        End Try
    End Sub

    Public Function IsDropboxRunning() As Boolean
        'Based on algorithm here: http://www.codeproject.com/KB/vb/EndProcessLoop.aspx
        Dim colProcess() As System.Diagnostics.Process = System.Diagnostics.Process.GetProcesses()

        For Each objProcess In colProcess
            Try
                ' Reading MainModule throws for processes this one cannot inspect. The empty Catch
                ' skips those, so such a process never counts as running.
                If objProcess.MainModule.ModuleName.ToUpper() = "DROPBOX.EXE" Then
                    Return True
                End If
            Catch ex As Exception

            End Try
        Next

        Return False
    End Function

    Public Function StrToByteArray(ByVal strString As String) As Byte()

        Try
            ' Characters outside ASCII become "?"; UpdateDbPath has already escaped them.
            Dim enc As New System.Text.ASCIIEncoding()
            Return enc.GetBytes(strString)
        Catch ex As Exception
            ' On failure the result is an empty array rather than an exception.
            Return New Byte() {}
        End Try
    End Function

    Public Function ByteArrayToStr(ByVal arrBytes() As Byte) As String
        Try
            ' Bytes above 127 decode as "?", so only ASCII settings values survive unchanged.
            Dim enc As New System.Text.ASCIIEncoding()
            Return enc.GetString(arrBytes)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Function FileExists(ByVal strFileFullPath As String) As Boolean
        Try
            ' A malformed path string makes FileInfo throw, and that case is reported as not
            ' existing.
            Dim fiTheFileInfo As New FileInfo(strFileFullPath)

            Return fiTheFileInfo.Exists
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function FolderExists(ByVal strFolderPath As String) As Boolean
        Try
            ' Same rule as FileExists: an invalid path counts as a folder that does not exist.
            Dim diTheFolderInfo As New DirectoryInfo(strFolderPath)

            Return diTheFolderInfo.Exists
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function FixPath(ByVal strPath As String) As String
        ' Strips trailing backslashes and double quotes one at a time until the last character is
        ' neither. Example: D:\Box\" becomes D:\Box\ and then D:\Box.
        While strPath.Substring(strPath.Length - 1) = "\" Or strPath.Substring(strPath.Length - 1) = ControlChars.Quote
            strPath = strPath.Substring(0, strPath.Length - 1)
        End While

        Return strPath
    End Function
End Module
