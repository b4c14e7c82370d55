''' <summary>
''' Looks up a module's version number in tblCust_Comp and formats it for display, with fenrobexApp
''' supplying the fixed module code used when none is given. The reader takes the first matching
''' row, and the code is sent as a four-character VarChar. An absent or empty VersionNum becomes
''' ".VerOnlyErr.", so callers can tell a missing version from a failed query. A "v" prefix is added
''' unless bDropV is set, so a stored value X yields "vX" or "X".
''' </summary>
Module _fenrobexProject
    ''' <summary>
    ''' Version string for a module code, defaulting to fenrobexApp(). Returns "" on error.
    ''' </summary>
    Public Function fenrobexProjectVerOnly(Optional sModCode As String = "", Optional bDropV As Boolean = False) As String

        Try
            Dim cVerNum As String = ""
            Dim cSQL As String
            If sModCode = "" Then sModCode = fenrobexApp()

            cSQL = "SELECT tblCust_Comp.VersionNum "
            cSQL = cSQL & "FROM tblCust_Comp "
            cSQL = cSQL & "WHERE ((tblCust_Comp.ModuleCode = @ModCode)) "

            Using cn As New SqlClient.SqlConnection(_fenrobexSQL.fenrobexSQLODBC)
                Using cmd As New SqlClient.SqlCommand(cSQL, cn)
                    cn.Open()
                    cmd.CommandText = cSQL
                    cmd.Parameters.Add("@ModCode", SqlDbType.VarChar, 4).Value = sModCode
                    Using rs As SqlClient.SqlDataReader = cmd.ExecuteReader
                        If rs.HasRows Then
                            rs.Read()
                            cVerNum = rs.GetString(rs.GetOrdinal("VersionNum"))
                        End If
                        If cVerNum = "" Then cVerNum = ".VerOnlyErr."

                        cVerNum = IIf(bDropV, "", "v") & cVerNum

                        Return cVerNum
                    End Using
                End Using
            End Using

        Catch ex As Exception
            fenrobexErr(Err.Number, ex.ToString(), , , )
            LogEntryAdd("Error getting version info: ", ex)
            Return ""
        End Try

    End Function


    Public Function fenrobexApp() As String
        Return "Chir"
    End Function


End Module
