' Writes the broker script mappings held in dtScriptMapping to the database, making one
' stored-procedure call per row, and reports whether every call succeeded. Each row's "Temp" value
' is the broker's script. Depending on whether the row already names a master script and on its
' "Create" flag, the row either inserts a new script master, deletes the broker mapping, or saves
' a mapping to an existing script. The class field strBroker picks the branch, which decides which
' column is tested and where the mapped code is read from. Attributes for inserted scripts come
' from class fields that must be set before the call. The connection is opened if needed and
' closed on every exit.
Imports System.Data
Imports System.Data.SqlClient
Imports libDAAB.SqlHelper
Imports System.Net.Mail
Imports System.Web

Imports System
Imports System.Security.Cryptography
Imports SolleTix.Galnelin.Messages

Partial Public Class clsDataLayer


    ''' <summary>
    ''' SecurityType is stored in the class field strSecurityType, so it is still set after the call
    ''' returns. It goes into every insert made during the loop. Returns True only when no
    ''' stored-procedure call failed.
    ''' </summary>
    Public Function fnSaveScriptForMapping(ByVal SecurityType As String) As Boolean

        ' Filled from the "Temp" column on each row. It is the broker's script and is sent as the
        ' script argument to every procedure the row calls.
        Dim strScript As String
        ' The master script code that a row is mapped to. Its source column depends on the broker
        ' branch.
        Dim selcode As String
        ' Set by any row whose call throws. The loop keeps going, so the other rows are still
        ' written, and the final result becomes False.
        Dim blnRowFailed As Boolean = False

        Try

            ' A connection that is already open is reused as is. A closed one is first attached to
            ' the user database and then opened.
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' Sector and script type are fixed, so every script inserted here is sent as "OTHERS"
            ' / "EQ.SHARES", whatever the class fields held before.
            strSecurityType = SecurityType

            strSector = "OTHERS"
            strScriptType = "EQ.SHARES"

            ' UCase makes the broker match case-insensitive, so "karmic" and "Karmic" both take
            ' this branch. Any name that is neither KARMIC nor SHAREKHAN takes the final Else
            ' branch.
            If UCase(strBroker) = "KARMIC" Then
                ' Rows are handled in table order, one at a time. An empty table runs no calls and
                ' the function returns True.
                For i = 0 To dtScriptMapping.Rows.Count - 1

                    Dim dRow As DataRow = dtScriptMapping.Rows(i)

                    strScript = dRow("Temp")
                    ' Reset on each row so that one row's code is never sent with the next row. A
                    ' DBNull ACScriptCode becomes an empty string.
                    strBSEcode = ""
                    ' No column check comes before this one, unlike in the other two branches. The
                    ' table must therefore contain ACScriptCode, because a missing column throws
                    ' and the outer handler then returns False.
                    If Not dRow("ACScriptCode") Is Nothing Then
                        strBSEcode = IIf(IsDBNull(dRow("ACScriptCode")), "", dRow("ACScriptCode"))
                    End If
                    ' The branch is keyed on "Script Name". DBNull means a new script is inserted
                    ' only when Create is True. An empty string means the script is inserted when
                    ' Create is True and the mapping is deleted otherwise. Any other value saves a
                    ' mapping.
                    If IsDBNull(dRow("Script Name")) Then
                        ' A DBNull Create is treated as "do nothing", so a row with no script name
                        ' and no flag makes no call.
                        If Not IsDBNull(dRow("Create")) Then
                            If dRow("Create") = True Then
                                Try

                                    ' Text values have each single quote doubled so they stay
                                    ' inside their SQL literals. For example, X'Y is sent as
                                    ' 'X''Y'. Booleans are sent as 1 or 0, and two positions are
                                    ' passed as the literal NULL. Face value and market lot are
                                    ' quoted while unit is not.
                                    strSql = "Execute Usp_InsertScript_MasterForMapping      '" & Replace(strScript, "'", "''") & "'," & fnSqlNumber(decUnit) & ",'" & Replace(strSecurityType, "'", "''") & "','" & Replace(strGroup, "'", "''") & "','" & Replace(strSector, "'", "''") & "','" & Replace(strScriptType, "'", "''") & "','" & fnSqlNumber(decFaceValue) & "','" & intMarLot & "'," & IIf(blnConvertible = True, 1, 0) & ",NULL,NULL,'" & Replace(stradd1, "'", "''") & "','" & Replace(stradd2, "'", "''") & "','" & Replace(stradd3, "'", "''") & "','" & Replace(stradd4, "'", "''") & "','" & Replace(strBSEcode, "'", "''") & "'," & IIf(blnExempted = True, 1, 0) & ",'" & Replace(strISINNo, "'", "''") & "','" & Replace(strNSEcode, "'", "''") & "'," & IIf(blnlock = True, 1, 0) & ",'" & Replace(strUserID, "'", "''") & "'," & IIf(blnQuoted = True, 1, 0) & "," & IIf(blnShowInTicker = True, 1, 0)


                                    ' The broker is added as the last argument, which ties the new
                                    ' script master to this broker's mapping.
                                    strSql = strSql & ",'" & Replace(strBroker, "'", "''") & "'"

                                    ' Runs on the shared conn. Each call stands alone, so calls
                                    ' that succeeded earlier stay written even when a later row
                                    ' fails.
                                    SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)

                                Catch ex As Exception
                                    ' The error is swallowed on purpose so the loop moves on to
                                    ' the next row. Only the return value shows that it happened.
                                    blnRowFailed = True
                                End Try
                            End If
                        End If

                    ElseIf dRow("Script Name") = "" Then

                        ' IIf returns False for DBNull, so a missing flag counts as "not create"
                        ' and the Else branch deletes the mapping.
                        If IIf(IsDBNull(dRow("Create")) = True, False, dRow("Create")) = True Then
                            Try

                                strSql = "Execute Usp_InsertScript_MasterForMapping      '" & Replace(strScript, "'", "''") & "'," & fnSqlNumber(decUnit) & ",'" & Replace(strSecurityType, "'", "''") & "','" & Replace(strGroup, "'", "''") & "','" & Replace(strSector, "'", "''") & "','" & Replace(strScriptType, "'", "''") & "','" & fnSqlNumber(decFaceValue) & "','" & intMarLot & "'," & IIf(blnConvertible = True, 1, 0) & ",NULL,NULL,'" & Replace(stradd1, "'", "''") & "','" & Replace(stradd2, "'", "''") & "','" & Replace(stradd3, "'", "''") & "','" & Replace(stradd4, "'", "''") & "','" & Replace(strBSEcode, "'", "''") & "'," & IIf(blnExempted = True, 1, 0) & ",'" & Replace(strISINNo, "'", "''") & "','" & Replace(strNSEcode, "'", "''") & "'," & IIf(blnlock = True, 1, 0) & ",'" & Replace(strUserID, "'", "''") & "'," & IIf(blnQuoted = True, 1, 0) & "," & IIf(blnShowInTicker = True, 1, 0)


                                strSql = strSql & ",'" & Replace(strBroker, "'", "''") & "'"

                                SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)

                            Catch ex As Exception
                                blnRowFailed = True
                            End Try
                        Else
                            Try
                                ' Removes the broker mapping for this script when the row has an
                                ' empty name and Create is not set.
                                strSql = "Execute Usp_DeleteScriptForMapping  '" & Replace(strScript, "'", "''") & "','" & Replace(strBroker, "'", "''") & "'"

                                SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)

                            Catch ex As Exception
                                blnRowFailed = True
                            End Try
                        End If
                    Else

                        ' Every arm of this test picks "Scrip Name", so in the KARMIC branch the
                        ' mapped code always comes from that column, whatever "Script" holds.
                        If IsDBNull(dRow("Script")) Then
                            selcode = dRow("Scrip Name")
                        ElseIf dRow("Script") = "" Then
                            selcode = dRow("Scrip Name")
                        Else
                            selcode = dRow("Scrip Name")
                        End If

                        Try

                            ' Links the master code selcode to the broker script strScript for
                            ' strBroker.
                            strSql = "Execute Usp_SaveScriptForMapping '" & Replace(selcode, "'", "''") & "','" & Replace(strScript, "'", "''") & "','" & Replace(strBroker, "'", "''") & "'"
                            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
                        Catch ex As Exception
                            blnRowFailed = True
                        End Try

                    End If
                Next

            ElseIf UCase(strBroker) = "SHAREKHAN" Then
                ' SHAREKHAN rows are keyed on the "Script" column, not on "Script Name". The
                ' outcomes are the same: insert on DBNull with Create, insert or delete on an
                ' empty string, and save otherwise.
                For i = 0 To dtScriptMapping.Rows.Count - 1

                    Dim dRow As DataRow = dtScriptMapping.Rows(i)

                    strScript = dRow("Temp")
                    strBSEcode = ""
                    ' ACScriptCode is optional here. Without the column, strBSEcode stays empty
                    ' for each inserted script.
                    If dtScriptMapping.Columns.Contains("ACScriptCode") Then
                        If Not dRow("ACScriptCode") Is Nothing Then
                            strBSEcode = IIf(IsDBNull(dRow("ACScriptCode")), "", dRow("ACScriptCode"))
                        End If
                    End If
                    If IsDBNull(dRow("Script")) Then
                        If Not IsDBNull(dRow("Create")) Then
                            If dRow("Create") = True Then
                                Try

                                    strSql = "Execute Usp_InsertScript_MasterForMapping      '" & Replace(strScript, "'", "''") & "'," & fnSqlNumber(decUnit) & ",'" & Replace(strSecurityType, "'", "''") & "','" & Replace(strGroup, "'", "''") & "','" & Replace(strSector, "'", "''") & "','" & Replace(strScriptType, "'", "''") & "','" & fnSqlNumber(decFaceValue) & "','" & intMarLot & "'," & IIf(blnConvertible = True, 1, 0) & ",NULL,NULL,'" & Replace(stradd1, "'", "''") & "','" & Replace(stradd2, "'", "''") & "','" & Replace(stradd3, "'", "''") & "','" & Replace(stradd4, "'", "''") & "','" & Replace(strBSEcode, "'", "''") & "'," & IIf(blnExempted = True, 1, 0) & ",'" & Replace(strISINNo, "'", "''") & "','" & Replace(strNSEcode, "'", "''") & "'," & IIf(blnlock = True, 1, 0) & ",'" & Replace(strUserID, "'", "''") & "'," & IIf(blnQuoted = True, 1, 0) & "," & IIf(blnShowInTicker = True, 1, 0)


                                    strSql = strSql & ",'" & Replace(strBroker, "'", "''") & "'"

                                    SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)

                                Catch ex As Exception
                                    blnRowFailed = True
                                End Try
                            End If
                        End If

                    ElseIf dRow("Script") = "" Then

                        ' If Create is not True, the mapping is deleted and a new one is saved to
                        ' the "Scrip Name" code, all inside a single Try.
                        If IIf(IsDBNull(dRow("Create")) = True, False, dRow("Create")) = True Then
                            Try

                                strSql = "Execute Usp_InsertScript_MasterForMapping      '" & Replace(strScript, "'", "''") & "'," & fnSqlNumber(decUnit) & ",'" & Replace(strSecurityType, "'", "''") & "','" & Replace(strGroup, "'", "''") & "','" & Replace(strSector, "'", "''") & "','" & Replace(strScriptType, "'", "''") & "','" & fnSqlNumber(decFaceValue) & "','" & intMarLot & "'," & IIf(blnConvertible = True, 1, 0) & ",NULL,NULL,'" & Replace(stradd1, "'", "''") & "','" & Replace(stradd2, "'", "''") & "','" & Replace(stradd3, "'", "''") & "','" & Replace(stradd4, "'", "''") & "','" & Replace(strBSEcode, "'", "''") & "'," & IIf(blnExempted = True, 1, 0) & ",'" & Replace(strISINNo, "'", "''") & "','" & Replace(strNSEcode, "'", "''") & "'," & IIf(blnlock = True, 1, 0) & ",'" & Replace(strUserID, "'", "''") & "'," & IIf(blnQuoted = True, 1, 0) & "," & IIf(blnShowInTicker = True, 1, 0)


                                strSql = strSql & ",'" & Replace(strBroker, "'", "''") & "'"

                                SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
                            Catch ex As Exception
                                blnRowFailed = True
                            End Try
                        Else
                            Try
                                ' If this delete throws, the save that follows in the same Try is
                                ' skipped and the row counts as failed.
                                strSql = "Execute Usp_DeleteScriptForMapping  '" & Replace(strScript, "'", "''") & "','" & Replace(strBroker, "'", "''") & "'"

                                SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)

                                ' This runs only where "Script" is an empty string, so the ElseIf
                                ' always matches and selcode becomes "Scrip Name".
                                If IsDBNull(dRow("Script")) Then
                                    selcode = dRow("Scrip Name")
                                ElseIf dRow("Script") = "" Then
                                    selcode = dRow("Scrip Name")
                                End If


                                strSql = "Execute Usp_SaveScriptForMapping '" & Replace(selcode, "'", "''") & "','" & Replace(strScript, "'", "''") & "','" & Replace(strBroker, "'", "''") & "'"
                                SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)


                            Catch ex As Exception
                                blnRowFailed = True
                            End Try
                        End If
                    Else

                        ' For example, Script "ABC" maps the broker script to ABC. A DBNull or
                        ' empty Script falls back to "Scrip Name".
                        If IsDBNull(dRow("Script")) Then
                            selcode = dRow("Scrip Name")
                        ElseIf dRow("Script") = "" Then
                            selcode = dRow("Scrip Name")
                        Else
                            selcode = dRow("Script")
                        End If

                        Try

                            strSql = "Execute Usp_SaveScriptForMapping '" & Replace(selcode, "'", "''") & "','" & Replace(strScript, "'", "''") & "','" & Replace(strBroker, "'", "''") & "'"
                            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
                        Catch ex As Exception
                            blnRowFailed = True
                        End Try

                    End If
                Next
            Else
                ' Every other broker uses this branch. Rows are skipped entirely when the table
                ' has no "Script Name" column.
                For i = 0 To dtScriptMapping.Rows.Count - 1

                    Dim dRow As DataRow = dtScriptMapping.Rows(i)

                    strScript = dRow("Temp")
                    strBSEcode = ""
                    If dtScriptMapping.Columns.Contains("ACScriptCode") Then
                        If Not dRow("ACScriptCode") Is Nothing Then
                            strBSEcode = IIf(IsDBNull(dRow("ACScriptCode")), "", dRow("ACScriptCode"))
                        End If
                    End If
                    ' Without this column no row makes any call, and the function returns True.
                    If dtScriptMapping.Columns.Contains("Script Name") Then
                        If IsDBNull(dRow("Script Name")) Then
                            If Not IsDBNull(dRow("Create")) Then
                                If dRow("Create") = True Then
                                    Try

                                        ' Same insert as in the broker branches above, built from
                                        ' the same class fields.
                                        strSql = "Execute Usp_InsertScript_MasterForMapping      '" & Replace(strScript, "'", "''") & "'," & fnSqlNumber(decUnit) & ",'" & Replace(strSecurityType, "'", "''") & "','" & Replace(strGroup, "'", "''") & "','" & Replace(strSector, "'", "''") & "','" & Replace(strScriptType, "'", "''") & "','" & fnSqlNumber(decFaceValue) & "','" & intMarLot & "'," & IIf(blnConvertible = True, 1, 0) & ",NULL,NULL,'" & Replace(stradd1, "'", "''") & "','" & Replace(stradd2, "'", "''") & "','" & Replace(stradd3, "'", "''") & "','" & Replace(stradd4, "'", "''") & "','" & Replace(strBSEcode, "'", "''") & "'," & IIf(blnExempted = True, 1, 0) & ",'" & Replace(strISINNo, "'", "''") & "','" & Replace(strNSEcode, "'", "''") & "'," & IIf(blnlock = True, 1, 0) & ",'" & Replace(strUserID, "'", "''") & "'," & IIf(blnQuoted = True, 1, 0) & "," & IIf(blnShowInTicker = True, 1, 0)


                                        strSql = strSql & ",'" & Replace(strBroker, "'", "''") & "'"

                                        SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)

                                    Catch ex As Exception
                                        blnRowFailed = True
                                    End Try
                                End If
                            End If

                        ElseIf dRow("Script Name") = "" Then

                            ' A DBNull flag counts as False, which leads to the delete below.
                            If IIf(IsDBNull(dRow("Create")) = True, False, dRow("Create")) = True Then
                                Try

                                    strSql = "Execute Usp_InsertScript_MasterForMapping      '" & Replace(strScript, "'", "''") & "'," & fnSqlNumber(decUnit) & ",'" & Replace(strSecurityType, "'", "''") & "','" & Replace(strGroup, "'", "''") & "','" & Replace(strSector, "'", "''") & "','" & Replace(strScriptType, "'", "''") & "','" & fnSqlNumber(decFaceValue) & "','" & intMarLot & "'," & IIf(blnConvertible = True, 1, 0) & ",NULL,NULL,'" & Replace(stradd1, "'", "''") & "','" & Replace(stradd2, "'", "''") & "','" & Replace(stradd3, "'", "''") & "','" & Replace(stradd4, "'", "''") & "','" & Replace(strBSEcode, "'", "''") & "'," & IIf(blnExempted = True, 1, 0) & ",'" & Replace(strISINNo, "'", "''") & "','" & Replace(strNSEcode, "'", "''") & "'," & IIf(blnlock = True, 1, 0) & ",'" & Replace(strUserID, "'", "''") & "'," & IIf(blnQuoted = True, 1, 0) & "," & IIf(blnShowInTicker = True, 1, 0)


                                    strSql = strSql & ",'" & Replace(strBroker, "'", "''") & "'"

                                    SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)

                                Catch ex As Exception
                                    blnRowFailed = True
                                End Try
                            Else
                                Try
                                    ' Deletes only. Unlike the SHAREKHAN branch, no save follows
                                    ' the delete.
                                    strSql = "Execute Usp_DeleteScriptForMapping  '" & Replace(strScript, "'", "''") & "','" & Replace(strBroker, "'", "''") & "'"

                                    SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)

                                Catch ex As Exception
                                    blnRowFailed = True
                                End Try
                            End If
                        Else

                            ' When "Script" holds a value, the mapped code comes from "Script
                            ' Name". Otherwise it comes from "Scrip Name".
                            If IsDBNull(dRow("Script")) Then
                                selcode = dRow("Scrip Name")
                            ElseIf dRow("Script") = "" Then
                                selcode = dRow("Scrip Name")
                            Else
                                selcode = dRow("Script Name")
                            End If

                            Try

                                ' Failures here are handled in the same way as for the other rows:
                                ' recorded, and the loop goes on.
                                strSql = "Execute Usp_SaveScriptForMapping '" & Replace(selcode, "'", "''") & "','" & Replace(strScript, "'", "''") & "','" & Replace(strBroker, "'", "''") & "'"
                                SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
                            Catch ex As Exception
                                blnRowFailed = True
                            End Try

                        End If
                    End If

                Next


            End If

            ' True means the loop finished with every call saved. A failed call lets the loop
            ' carry on but makes the function return False.
            Return Not blnRowFailed

        Catch ex As Exception
            ' Reached only by errors outside the per-row Try blocks, such as opening the
            ' connection or reading a missing column. It sets the class field blnResult, and 0
            ' converts to False for the Boolean return.
            blnResult = False
            Return 0
        Finally
            ' Runs on every exit, including after the Return statements. The connection is closed
            ' even if it was already open on entry, so callers get it back closed.
            conn.Close()
        End Try
    End Function

End Class
