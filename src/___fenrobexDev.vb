''' <summary>
''' Decides whether the program runs on one of a fixed set of known machines by lowercasing the
''' computer name and matching it against hard-coded names. It returns True on a match and False
''' otherwise. A failure while reading the name is reported, logged and rethrown rather than treated
''' as False.
''' </summary>
Module ___fenrobexDev
    Public Function isSunbakedMachine() As Boolean
        Dim pResult As Boolean = False
        Try
            Dim cMachineName As String = My.Computer.Name.ToLower
            Select Case cMachineName
                Case "devuser1", "devuser1xp", "devuser2", "devuser3", "devuser4", "devuser5", "devuser6", "devuser7", "testwin7", "testxp", "w7devuser1", "w7devuser5", "w7devuser6"
                    pResult = True
                Case "vm-winxpprosp3", "win-amh3903ikh1" 'XP VM 
                    pResult = True
                Case "4bs_pc"
                    pResult = True
                Case Else
                    pResult = False
            End Select
        Catch ex As Exception
            fenrobexErr(0, ex.Message, , , )
            LogEntryAdd("An error occurred determining if this is a sunbaked machine.", ex)
            Throw
        End Try
        Return pResult
    End Function
End Module
