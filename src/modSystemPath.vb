''' <summary>
''' Resolves file-system locations from settings held in tblSystemPath and tblCust_User.
''' GetSystemPath is the base lookup: it reads a path and its dialog type by key and returns either
''' an existing file or a folder ending in a backslash. The PathRoot entry feeds every derived
''' folder, either directly or through GetPatnPath for the per-patient subfolders. Each function
''' reports and logs its own exceptions and returns an empty string, so callers test for "" rather
''' than catching. The LastDocOpenedPath pair stores and restores a per-user folder.
''' </summary>
Module modSystemPath
    ''' <summary>
    ''' Both queries run on one connection and one command object, so the second query reuses the
    ''' parameter added for the first by setting its value by name.
    ''' </summary>
    Public Function GetSystemPath(ByVal cPathKeyCode As String) As String
        Dim pPath As String = ""
        Try
            Dim cPath As String
            Dim cDialType As String
            Using cn As New SqlClient.SqlConnection(_fenrobexSQL.fenrobexSQLODBC("cs5"))
                cn.Open()
                Using cmd = cn.CreateCommand()

                    cmd.CommandText = "SELECT tblSystemPath.SystemPath FROM tblSystemPath WHERE ((tblSystemPath.PathKeyCode = @PathKeyCode))"
                    cmd.Parameters.Add("@PathKeyCode", SqlDbType.VarChar, 20).Value = cPathKeyCode
                    ' ExecuteScalar returns Nothing when no row has this key, which the tests
                    ' below treat as an empty path.
                    cPath = cmd.ExecuteScalar()

                    cmd.CommandText = "SELECT tblSystemPath.DialogType FROM tblSystemPath WHERE ((tblSystemPath.PathKeyCode = @PathKeyCode))"
                    cmd.Parameters("@PathKeyCode").Value = cPathKeyCode
                    cDialType = cmd.ExecuteScalar()
                End Using
            End Using
            ' Type "F" marks a file, returned only if it exists on disk. Any other type is a
            ' folder that gets exactly one trailing backslash, so C:\Data and C:\Data\ both become
            ' C:\Data\. A folder is never checked for existence.
            If cDialType = "F" Then
                If System.IO.File.Exists(cPath & "") Then
                    pPath = cPath
                Else
                    pPath = ""
                End If
            Else
                ' Appending "" turns a Nothing result into an empty string, so an unknown key
                ' yields "" for either dialog type.
                If (cPath & "") <> "" Then
                    pPath = cPath & IIf(Right(cPath, 1) <> "\", "\", "")
                End If
            End If
        Catch ex As Exception
            fenrobexErr(0, ex.Message, , , ) : LogEntryAdd("An error occurred getting a system path.", ex) : pPath = ""
        End Try
        Return pPath
    End Function

    ''' <summary>
    ''' Builds the patient folder under PathRoot: for customer 42 and root C:\Data\ the result is
    ''' C:\Data\Patient\P42\. An empty root yields "", and the folder is neither created nor
    ''' checked.
    ''' </summary>
    Public Function GetPatnPath(ByVal lCustId As Long) As String
        Dim pPath As String = ""
        Try
            Dim cPathRoot As String = GetSystemPath("PathRoot")
            If (cPathRoot & "") <> "" Then
                ' GetSystemPath adds the backslash only for folder-type entries, so this covers a
                ' PathRoot stored with type "F".
                If Right(cPathRoot, 1) <> "\" Then cPathRoot = cPathRoot & "\"
                cPathRoot = cPathRoot & "Patient\P" & lCustId & "\"
                pPath = cPathRoot
            End If
        Catch ex As Exception
            pPath = "" : fenrobexErr(0, ex.Message, , , ) : LogEntryAdd("An error occurred getting the patient path.", ex)
        End Try
        Return pPath
    End Function

    ''' <summary>
    ''' Appends Docs\ to the patient folder, giving C:\Data\Patient\P42\Docs\ in the example above.
    ''' An empty patient path propagates as "".
    ''' </summary>
    Public Function GetPatnDocPath(ByVal lCustId As Long) As String
        Dim pPath As String = ""
        Try
            Dim cPathPatn As String = GetPatnPath(lCustId)
            If (cPathPatn & "") <> "" Then
                ' A non-empty GetPatnPath result already ends in a backslash, so this line adds
                ' nothing for the current caller chain.
                If Right(cPathPatn, 1) <> "\" Then cPathPatn = cPathPatn & "\"
                cPathPatn = cPathPatn & "Docs\"
                pPath = cPathPatn
            End If
        Catch ex As Exception
            fenrobexErr(0, ex.Message, , , ) : LogEntryAdd("An error occurred getting the patient document path.", ex)
            pPath = ""
        End Try
        Return pPath
    End Function

    ''' <summary>
    ''' Unlike the patient subfolders, spec documents sit directly under PathRoot: customer 42 with
    ''' root C:\Data\ gives C:\Data\SpecDoc\P42\.
    ''' </summary>
    Public Function GetSpecDocPath(ByVal lCustId As Long) As String
        Dim pPath As String = ""
        Try
            Dim cPathRoot As String = GetSystemPath("PathRoot")
            If (cPathRoot & "") <> "" Then
                If Right(cPathRoot, 1) <> "\" Then cPathRoot = cPathRoot & "\"
                cPathRoot = cPathRoot & "SpecDoc\P" & lCustId & "\"
                pPath = cPathRoot
            End If
        Catch ex As Exception
            pPath = "" : fenrobexErr(0, ex.Message, , , ) : LogEntryAdd("An error occurred getting the Spec Doc path.", ex)
        End Try
        Return pPath
    End Function

    ''' <summary>
    ''' Email, SOAP and XRayImport folders follow the same pattern as Docs, each a direct child of
    ''' the patient folder, e.g. C:\Data\Patient\P42\Email\.
    ''' </summary>
    Public Function GetPatnEmailPath(ByVal lCustId As Long) As String
        Dim pPath As String = ""
        Try
            Dim cPathPatn As String = GetPatnPath(lCustId)
            If (cPathPatn & "") <> "" Then
                If Right(cPathPatn, 1) <> "\" Then cPathPatn = cPathPatn & "\"
                cPathPatn = cPathPatn & "Email\"
                pPath = cPathPatn
            End If
        Catch ex As Exception
            pPath = "" : fenrobexErr(0, ex.Message, , , ) : LogEntryAdd("An error occurred getting the patient email path.", ex)
        End Try
        Return pPath
    End Function

    Public Function GetPatnSOAPPath(ByVal lCustId As Long) As String
        Dim pPath As String = ""
        Try
            Dim cPathPatn As String = GetPatnPath(lCustId)
            If (cPathPatn & "") <> "" Then
                If Right(cPathPatn, 1) <> "\" Then cPathPatn = cPathPatn & "\"
                cPathPatn = cPathPatn & "SOAP\"
                pPath = cPathPatn
            End If
        Catch ex As Exception
            pPath = "" : fenrobexErr(0, ex.Message, , , ) : LogEntryAdd("An error occurred getting the patient SOAP path.", ex)
        End Try
        Return pPath
    End Function

    Public Function GetPatnXRaySourcePath(ByVal lCustId As Long) As String
        Dim pPath As String = ""
        Try
            Dim cPathPatn As String = GetPatnPath(lCustId)
            If (cPathPatn & "") <> "" Then
                If Right(cPathPatn, 1) <> "\" Then cPathPatn = cPathPatn & "\"
                cPathPatn = cPathPatn & "XRayImport\"
                pPath = cPathPatn
            End If
        Catch ex As Exception
            pPath = "" : fenrobexErr(0, ex.Message, , , ) : LogEntryAdd("An error occurred getting the X-Ray source path.", ex)
        End Try
        Return pPath
    End Function
    ''' <summary>
    ''' Import, Export, Backups, phpAB, phpMB and Images are fixed children of PathRoot with no
    ''' customer part, e.g. C:\Data\Import\ for root C:\Data\.
    ''' </summary>
    Public Function GetImportPath() As String
        Dim pPath As String = ""
        Try
            Dim cPathRoot As String = fenrobexNzStr(GetSystemPath("PathRoot"), "")
            If (cPathRoot & "") <> "" Then
                If Right(cPathRoot, 1) <> "\" Then cPathRoot = cPathRoot & "\"
                cPathRoot = cPathRoot & "Import\"
                pPath = cPathRoot
            End If
        Catch ex As Exception
            pPath = "" : fenrobexErr(0, ex.Message, , , ) : LogEntryAdd("An error occurred getting the import path.", ex)
        End Try
        Return pPath
    End Function

    Public Function GetExportPath() As String
        Dim pPath As String = ""
        Try
            Dim cPathRoot As String = fenrobexNzStr(GetSystemPath("PathRoot"), "")
            If (cPathRoot & "") <> "" Then
                If Right(cPathRoot, 1) <> "\" Then cPathRoot = cPathRoot & "\"
                cPathRoot = cPathRoot & "Export\"
                pPath = cPathRoot
            End If
        Catch ex As Exception
            pPath = "" : fenrobexErr(0, ex.Message, , , ) : LogEntryAdd("An error occurred getting the export path.", ex)
        End Try
        Return pPath
    End Function

    Public Function GetBackupPath() As String
        Dim pPath As String = ""
        Try
            Dim cPathRoot As String = fenrobexNzStr(GetSystemPath("PathRoot"), "")
            If (cPathRoot & "") <> "" Then
                If Right(cPathRoot, 1) <> "\" Then cPathRoot = cPathRoot & "\"
                cPathRoot = cPathRoot & "Backups\"
                pPath = cPathRoot
            End If
        Catch ex As Exception
            pPath = "" : fenrobexErr(0, ex.Message, , , ) : LogEntryAdd("An error occurred getting the backup path.", ex)
        End Try
        Return pPath
    End Function

    Public Function GetPHPPathAB() As String
        Dim pPath As String = ""
        Try
            Dim cPathRoot As String = fenrobexNzStr(GetSystemPath("PathRoot"), "")
            If (cPathRoot & "") <> "" Then
                If Right(cPathRoot, 1) <> "\" Then cPathRoot = cPathRoot & "\"
                cPathRoot = cPathRoot & "phpAB\"
                pPath = cPathRoot
            End If
        Catch ex As Exception
            pPath = "" : fenrobexErr(0, ex.Message, , , ) : LogEntryAdd("An error occurred getting the Alberta PHP path.", ex)
        End Try
        Return pPath
    End Function

    Public Function GetPHPPathMB() As String
        Dim pPath As String = ""
        Try
            Dim cPathRoot As String = fenrobexNzStr(GetSystemPath("PathRoot"), "")
            If (cPathRoot & "") <> "" Then
                If Right(cPathRoot, 1) <> "\" Then cPathRoot = cPathRoot & "\"
                cPathRoot = cPathRoot & "phpMB\"
                pPath = cPathRoot
            End If
        Catch ex As Exception
            pPath = "" : fenrobexErr(0, ex.Message, , , ) : LogEntryAdd("An error occurred getting the Manitoba PHP path.", ex)
        End Try
        Return pPath
    End Function

#Region "LastDocOpenedPath Settings"

    ''' <summary>
    ''' Returns the user's last document folder with a trailing backslash, or the Desktop folder
    ''' when nothing usable is stored. An exception returns "" instead of the Desktop.
    ''' </summary>
    Public Function LastDocOpenedPathGet(ByVal UserId As Long) As String
        Dim cPathLastOpen As String = ""
        Try
            Using cn As New SqlClient.SqlConnection(_fenrobexSQL.fenrobexSQLODBC("cs5"))
                cn.Open()
                Using cmd As SqlClient.SqlCommand = cn.CreateCommand
                    cmd.CommandText = "SELECT tblCust_User.LastDocOpenedPath FROM tblCust_User WHERE ((tblCust_User.UserId = @UserId))"
                    cmd.Parameters.Add("@UserId", SqlDbType.Int).Value = UserId
                    ' Nothing when the user has no row and DBNull when the column is NULL; both
                    ' fall back to the Desktop.
                    cPathLastOpen = fenrobexNzStr(cmd.ExecuteScalar, "")
                End Using
            End Using
            If (cPathLastOpen & "") <> "" Then
                If Right(cPathLastOpen, 1) <> "\" Then cPathLastOpen = cPathLastOpen & "\"
                ' A stored folder that no longer exists is dropped here so the Desktop fallback
                ' below applies.
                If System.IO.Directory.Exists(cPathLastOpen) = False Then cPathLastOpen = ""
            End If
            ' The Desktop path comes back without a trailing backslash, unlike a stored path.
            If (cPathLastOpen & "") = "" Then cPathLastOpen = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
            Return cPathLastOpen & ""
        Catch ex As Exception
            fenrobexErr(0, ex.Message, , , ) : LogEntryAdd("An error occurred getting the last opened path.", ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Stores a folder only if it exists, after giving it a trailing backslash so it matches what
    ''' LastDocOpenedPathGet returns. An empty PathName counts as success without touching the
    ''' database.
    ''' </summary>
    Public Function LastDocOpenedPathSave(ByVal UserId As Long, ByVal PathName As String) As Boolean
        Dim bResult As Boolean = False
        Try
            If (PathName & "") <> "" Then
                If Right(PathName, 1) <> "\" Then PathName = PathName & "\"
                ' A folder that does not exist skips the update and leaves the result False.
                If System.IO.Directory.Exists(PathName) Then
                    Using cn As New SqlClient.SqlConnection(_fenrobexSQL.fenrobexSQLODBC("cs5"))
                        cn.Open()
                        Using cmd As SqlClient.SqlCommand = cn.CreateCommand
                            Dim cSQL As String = ""
                            cSQL = "UPDATE tblCust_User " &
                                   "SET tblCust_User.LastDocOpenedPath = @PathName " &
                                   "WHERE ((tblCust_User.UserId = @UserId)) "
                            cmd.CommandText = cSQL
                            cmd.Parameters.Add("@PathName", SqlDbType.VarChar, 255).Value = PathName
                            cmd.Parameters.Add("UserId", SqlDbType.Int).Value = UserId
                            ' True only when the UPDATE changed at least one row; a UserId with no
                            ' tblCust_User row returns False and no row is inserted.
                            bResult = (cmd.ExecuteNonQuery <> 0)
                        End Using
                    End Using
                End If
            Else
                bResult = True
            End If
        Catch ex As Exception
            bResult = False : fenrobexErr(0, ex.Message, , , ) : LogEntryAdd("An error occurred saving the last opened path.", ex)
        End Try
        Return bResult
    End Function
#End Region

    ''' <summary>
    ''' Resolves the same way as the other PathRoot helpers, e.g. C:\Data\Images\ for root C:\Data\;
    ''' an empty root yields "".
    ''' </summary>
    Public Function GetImgPath() As String
        Dim pPath As String = ""
        Try
            Dim cPathRoot As String = modSystemPath.GetSystemPath("PathRoot")
            If (cPathRoot & "") <> "" Then
                If Right(cPathRoot, 1) <> "\" Then cPathRoot = cPathRoot & "\"
                cPathRoot = cPathRoot & "Images\"
                pPath = cPathRoot
            End If
        Catch ex As Exception
            pPath = "" : fenrobexErr(0, ex.Message, , , )
            LogEntryAdd("An error occurred getting the image path.", ex)
        End Try
        Return pPath
    End Function

End Module
