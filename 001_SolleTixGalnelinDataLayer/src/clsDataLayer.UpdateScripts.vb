' Sets up SQL Server logins, database users, schemas and role memberships for two accounts,
' installs helper database objects, and wraps several report and lookup queries. UpdateDBWithUser
' drives the setup. It checks the server logins over the master connection and creates any that
' are missing, then moves to the connection from fnGetSbyMasterDBConnectionWithSa, and then
' repeats user, schema, role and ownership setup for each database listed in data_Master. The
' T-SQL for the helper objects comes from script-builder functions that emit a Create or an Alter
' header depending on a flag. Every method shares the class-level conn and strQry fields, and the
' query wrappers all follow one pattern: attach and open a connection if it is closed, run a text
' command through SqlHelper, and close it in Finally.
Imports libDAAB
Imports solleTix.Personalpack.BusinessObjects
Imports System.Text
Imports System.Math
Partial Public Class clsDataLayer

#Region "Veriable Decalaration"

#End Region

   ''' <summary>
   ''' Returns True only when every step completes. Any exception sends it to the Catch, which
   ''' returns False. The order of steps matters: a login must exist on the server before CREATE
   ''' USER ... FOR LOGIN can succeed in any database.
   ''' </summary>
   Public Function UpdateDBWithUser() As Boolean
      Try
         conn = fnGetmasterDBConnection()
         ' Both flags start True and are cleared only when the count query finds no matching
         ' login, so each one means "login already present at the start".
         Dim blnsbyloginExist As Boolean = True
         Dim blnloginExist As Boolean = True
         conn.Open()
         strQry = "select Count([Name]) as Cnt  from  sys.sql_logins Where [Name] ='sbMaster'"
         ' ExecuteScalar returns the single Cnt value and CInt converts it. A result of 0 means no
         ' login with that name exists.
         If CInt(libDAAB.SqlHelper.ExecuteScalar(conn, CommandType.Text, strQry)) = 0 Then
            blnsbyloginExist = False
         End If
         strQry = "select Count([Name]) as Cnt  from  sys.sql_logins Where [Name] ='Appuser'"
         If CInt(libDAAB.SqlHelper.ExecuteScalar(conn, CommandType.Text, strQry)) = 0 Then
            blnloginExist = False
         End If
         ' Only the sbMaster check decides whether this block runs, and the block creates both
         ' logins plus the users in the database behind fnGetSbyMasterDBConnectionWithSa.
         ' blnloginExist is read only later, to gate the per-database loop.
         If blnsbyloginExist = False Then
            ' The login is given an explicit SID. SQL Server matches database users to logins by
            ' SID, so users created for this login in other databases map to the same account.
            strQry = "CREATE LOGIN [sbMaster] WITH PASSWORD='PASSWORD_PLACEHOLDER' ,SID = 0x03C0A5FC7B3B89439E4643099466990E, DEFAULT_DATABASE=[master], DEFAULT_LANGUAGE=[us_english], CHECK_EXPIRATION=OFF, CHECK_POLICY=ON"
            libDAAB.SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strQry)
            strQry = "ALTER LOGIN [sbMaster] enable"
            libDAAB.SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strQry)
            ' The dbcreator server role lets the login create databases on the server.
            strQry = "sys.sp_addsrvrolemember @loginame = N'sbMaster', @rolename = N'dbcreator'"
            libDAAB.SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strQry)
            strQry = "CREATE LOGIN [appuser] WITH PASSWORD='PASSWORD_PLACEHOLDER',SID = 0xCBF02E94E76E1F4AB9A50D210C03DFF8, DEFAULT_DATABASE=[master], DEFAULT_LANGUAGE=[us_english], CHECK_EXPIRATION=OFF, CHECK_POLICY=ON"
            libDAAB.SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strQry)
            strQry = "ALTER LOGIN [appuser] enable"
            libDAAB.SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strQry)
            strQry = "sys.sp_addsrvrolemember @loginame = N'appuser', @rolename = N'dbcreator'"
            libDAAB.SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strQry)

            ' Database users have to be created inside the target database, so the master
            ' connection is closed and conn is replaced with a connection to that database before
            ' the CREATE USER statements.
            If conn.State = ConnectionState.Open Then
               conn.Close()
            End If
            conn = fnGetSbyMasterDBConnectionWithSa()
            conn.Open()
            ' SQL Server accepts a default schema that does not exist yet. The schema is created
            ' on the next statement with this user as its owner.
            strQry = "CREATE USER [sbMaster] FOR LOGIN [sbMaster] WITH DEFAULT_SCHEMA=[sbMaster]"
            libDAAB.SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strQry)
            strQry = "CREATE SCHEMA [sbMaster] AUTHORIZATION [sbMaster]"
            libDAAB.SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strQry)

            ' The four sp_addrolemember calls are joined with CRLF into one batch and sent in a
            ' single round trip.
            strQry = "exec sp_addrolemember db_datareader, sbMaster " & vbCrLf
            strQry += "exec sp_addrolemember db_dataWriter, sbMaster " & vbCrLf
            strQry += "exec sp_addrolemember db_ddladmin, sbMaster " & vbCrLf
            strQry += "exec sp_addrolemember db_owner, sbMaster " & vbCrLf
            libDAAB.SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strQry)

            strQry = "CREATE USER [Appuser] FOR LOGIN [appuser] WITH DEFAULT_SCHEMA=[appuser]"
            libDAAB.SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strQry)
            strQry = "CREATE SCHEMA [appuser] AUTHORIZATION [appuser]"
            libDAAB.SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strQry)

            strQry = "exec sp_addrolemember db_datareader, appuser " & vbCrLf
            strQry += "exec sp_addrolemember db_dataWriter, appuser " & vbCrLf
            strQry += "exec sp_addrolemember db_ddladmin, appuser " & vbCrLf
            strQry += "exec sp_addrolemember db_owner, appuser " & vbCrLf
            libDAAB.SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strQry)

            ' Builds one batch that gathers every view, procedure, table and scalar function owned
            ' by dbo (xtype V, P, U, FN). For each it writes an sp_changeobjectowner call into
            ' #Temp, walks those rows with a cursor and runs each one through sp_executeSql. For
            ' example, a dbo table named Orders yields the text sp_changeobjectowner 'dbo.Orders',
            ' sbMaster.
            strQry = " DECLARE @Name nvarchar(517)"
            strQry += " SELECT 'sp_changeobjectowner ''' + ltrim(u.name) + '.' +"
            strQry += " ltrim(s.name) + ''''" & " + ', sbMaster ' as Name into #Temp"
            strQry += " FROM sysobjects s, sysusers u"
            strQry += " WHERE s.uid = u.uid AND u.name = 'dbo'AND xtype in ('V', 'P', 'U','FN') " & " order by s.name "
            strQry += " DECLARE alterOwnerCursor CURSOR FOR"
            strQry += " SELECT [name] FROM #Temp"
            strQry += " OPEN alterOwnerCursor "
            strQry += " FETCH NEXT FROM alterOwnerCursor INTO @Name"
            strQry += " WHILE @@FETCH_STATUS = 0"
            strQry += " BEGIN "
            strQry += " EXEC  sp_executeSql @Name"
            strQry += " FETCH NEXT FROM alterOwnerCursor INTO @Name"
            strQry += "    End"
            strQry += "   CLOSE alterOwnerCursor "
            strQry += " DEALLOCATE alterOwnerCursor "
            strQry += " drop table #Temp"
            ' The temp table, the cursor loop and the drop all run as one command on one session,
            ' so #Temp stays visible to the cursor for the whole batch.
            libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strQry)

         End If
         ' Depending on whether the block above ran, conn now points at either master or the
         ' database connection. Closing it here lets the next lines reopen a known target in both
         ' cases.
         If conn.State = ConnectionState.Open Then
            conn.Close()
         End If

         conn = fnGetSbyMasterDBConnectionWithSa()
         conn.Open()

         ' Looks up the procedure in sys.objects (types P or PC). The script is then generated as
         ' Create when the procedure is absent and as Alter when it is present, because issuing
         ' Create over an existing procedure raises an error and ends the method with False.
         strQry = " SELECT [Name] FROM sys.objects WHERE object_id = OBJECT_ID(N'sbMaster.Usp_DeleteDataBase') AND type in (N'P', N'PC')"
         Dim dsStoredprocedure As DataSet = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strQry)
         If dsStoredprocedure.Tables(0).Rows.Count = 0 Then
            strQry = FnDeleteDataBaseScript(True)
         Else
            strQry = FnDeleteDataBaseScript(False)
         End If
         ' CREATE or ALTER PROC must start its batch. The generated text holds only the procedure
         ' definition, so it is sent as its own command.
         libDAAB.SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strQry)




         ' The per-database loop runs only when the Appuser login was missing when the method
         ' started.
         If blnloginExist = False Then

            If conn.State = ConnectionState.Open Then
               conn.Close()
            End If
            conn = fnGetSbyMasterDBConnectionWithSa()
            ' Each row of data_Master names one database in DM_Name, and each row drives one pass
            ' of the loop.
            strQry = "select DM_Name from sbMaster.data_Master"
            Dim dt As DataSet = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strQry)
            For I As Integer = 0 To dt.Tables(0).Rows.Count - 1
               Dim strDbName As String = dt.Tables(0).Rows(I).Item("DM_Name")
               ' fnCheckDbExists takes no argument, so the class-level strNewDbName is assigned
               ' first. The setup below runs only when that call returns False.
               strNewDbName = strDbName
               If fnCheckDbExists() = False Then

                  If conn.State = ConnectionState.Open Then
                     conn.Close()
                  End If
                  ' Reconnects to the database named in the current row, so the users and schemas
                  ' below are created there.
                  conn = fnGetperosonalDBConnectionWithSa(strDbName)
                  conn.Open()

                  ' In this loop appuser is set up before sbMaster. Each user's schema is still
                  ' created after that user and is owned by it.
                  strQry = "CREATE USER [appuser] FOR LOGIN [appuser] WITH DEFAULT_SCHEMA=[appuser]"
                  libDAAB.SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strQry)
                  strQry = "CREATE SCHEMA [appuser] AUTHORIZATION [appuser]"
                  libDAAB.SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strQry)

                  strQry = "exec sp_addrolemember db_datareader, appuser " & vbCrLf
                  strQry += "exec sp_addrolemember db_dataWriter, appuser " & vbCrLf
                  strQry += "exec sp_addrolemember db_ddladmin, appuser " & vbCrLf
                  strQry += "exec sp_addrolemember db_owner, appuser " & vbCrLf
                  libDAAB.SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strQry)

                  strQry = "CREATE USER [sbMaster] FOR LOGIN [sbMaster] WITH DEFAULT_SCHEMA=[sbMaster]"
                  libDAAB.SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strQry)
                  strQry = "CREATE SCHEMA [sbMaster] AUTHORIZATION [sbMaster]"
                  libDAAB.SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strQry)

                  strQry = "exec sp_addrolemember db_datareader, sbMaster " & vbCrLf
                  strQry += "exec sp_addrolemember db_dataWriter, sbMaster " & vbCrLf
                  strQry += "exec sp_addrolemember db_ddladmin, sbMaster " & vbCrLf
                  strQry += "exec sp_addrolemember db_owner, sbMaster " & vbCrLf
                  libDAAB.SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strQry)

                  ' Both helper functions are sent with False, which means as ALTER, so each
                  ' database must already contain them. A missing function raises an error that
                  ' ends the whole method with False.
                  strQry = FnGetLastOfMonthScript(False)
                  libDAAB.SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strQry)

                  strQry = FnGetMonthNameScript(False)
                  libDAAB.SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strQry)

                  ' Same ownership transfer as in the block above, except that the dbo objects of
                  ' this database are handed to appuser.
                  strQry = " DECLARE @Name nvarchar(517)"
                  strQry += " SELECT 'sp_changeobjectowner ''' + ltrim(u.name) + '.' +"
                  strQry += " ltrim(s.name) + ''''" & " + ', appuser ' as Name into #Temp"
                  strQry += " FROM sysobjects s, sysusers u"
                  strQry += " WHERE s.uid = u.uid AND u.name = 'dbo'" & "AND xtype in ('V', 'P', 'U','FN') " & " order by s.name"
                  strQry += " DECLARE alterOwnerCursor CURSOR FOR"
                  strQry += " SELECT [name] FROM #Temp"
                  strQry += " OPEN alterOwnerCursor "
                  strQry += " FETCH NEXT FROM alterOwnerCursor INTO @Name"
                  strQry += " WHILE @@FETCH_STATUS = 0"
                  strQry += " BEGIN "
                  strQry += " EXEC  sp_executeSql @Name"
                  strQry += " FETCH NEXT FROM alterOwnerCursor INTO @Name"
                  strQry += "    End"
                  strQry += "   CLOSE alterOwnerCursor "
                  strQry += " DEALLOCATE alterOwnerCursor "
                  strQry += " drop table #Temp"
                  libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strQry)
               End If
            Next
         End If

      Catch ex As Exception
         ' Steps that already ran before the error are not undone, so a False result can leave
         ' logins, users or schemas partly created.
         Return False
      Finally
         ' Finally also runs on the success path, so conn is closed before True is returned.
         conn.Close()

      End Try
      Return True
   End Function

   Public Function FnGetLastOfMonthScript(ByVal blncreate As Boolean) As String
      Dim sb As New StringBuilder
      If blncreate = True Then
         sb.Append(" Create FUNCTION   fnLastOfMonth  (@dt as Datetime)     ")
      Else
         sb.Append(" Alter FUNCTION   fnLastOfMonth  (@dt as Datetime)     ")
      End If
      sb.Append(vbCrLf)
      sb.Append("returns datetime   ")
      sb.Append(vbCrLf)
      sb.Append("      ")
      sb.Append(vbCrLf)
      sb.Append("AS        ")
      sb.Append(vbCrLf)
      sb.Append("BEGIN       ")
      sb.Append(vbCrLf)
      sb.Append("declare @dtFirst as datetime     ")
      sb.Append(vbCrLf)
      sb.Append("declare @d as int      ")
      sb.Append(vbCrLf)
      sb.Append("declare @m as varchar(3)      ")
      sb.Append(vbCrLf)
      sb.Append("declare @y as int      ")
      sb.Append(vbCrLf)
      sb.Append("declare @dtLastOfMonth as datetime      ")
      sb.Append(vbCrLf)
      sb.Append("      ")
      sb.Append(vbCrLf)
      ' A null input skips the calculation and the function returns null.
      sb.Append("if @dt is not null      ")
      sb.Append(vbCrLf)
      sb.Append(" begin      ")
      sb.Append(vbCrLf)
      sb.Append("  set @d= 1   ")
      sb.Append(vbCrLf)
      ' Calls dbo.monthname with length 3 to get the three-letter month text, so the MonthName
      ' function must exist before this function is created or run.
      sb.Append("  set @m= dbo.monthname(month(@dt),3)      ")
      sb.Append(vbCrLf)
      sb.Append("  set @y= year(@dt)      ")
      sb.Append(vbCrLf)
      sb.Append("      ")
      sb.Append(vbCrLf)
      sb.Append("--  set @dtFirst =  cast( convert(varchar(2),@y)+'-'+@m+'-'+convert(varchar(2),@d) as datetime)      ")
      sb.Append(vbCrLf)
      sb.Append("  --set @dtFirst =  convert(  datetime,convert(varchar(2),@y)+'-'+@m+'-'+convert(varchar(2),@d))      ")
      sb.Append(vbCrLf)
      sb.Append("--set @dtFirst =  convert(varchar(2),@y)+'-'+@m+'-'+convert(varchar(2),@d)      ")
      sb.Append(vbCrLf)
      ' The three lines above are comments inside the generated SQL. Only this assignment runs,
      ' converting text such as 1-Apr-<year> to datetime by implicit conversion.
      sb.Append("set @dtFirst =  convert(varchar(2),@d)+'-'+@m+'-'+convert(varchar(4),@y)      ")
      sb.Append(vbCrLf)
      ' Subtracting the integer 1 from a datetime moves it back one day, which turns the first of
      ' the next month into the last of this one.
      sb.Append("  set @dtLastOfMonth = dateadd(month,1,@dtFirst) -1      ")
      sb.Append(vbCrLf)
      sb.Append(" end      ")
      sb.Append(vbCrLf)
      sb.Append("else      ")
      sb.Append(vbCrLf)
      sb.Append("  set @dtLastOfMonth= null      ")
      sb.Append(vbCrLf)
      sb.Append("      ")
      sb.Append(vbCrLf)
      sb.Append("return @dtLastOfMonth      ")
      sb.Append(vbCrLf)
      sb.Append("      ")
      sb.Append(vbCrLf)
      sb.Append("END")
      sb.Append(vbCrLf)

      Return sb.ToString
   End Function

   Public Function FnGetMonthNameScript(ByVal blncreate As Boolean) As String
      Dim sb As New StringBuilder


      If blncreate = True Then
         sb.Append(" Create FUNCTIOn [dbo].[MonthName](@Mon as int ,  @Len as int  )     ")
      Else
         sb.Append(" Alter FUNCTIOn [dbo].[MonthName](@Mon as int ,  @Len as int  )     ")
      End If

      sb.Append(vbCrLf)
      sb.Append(" RETURNS Varchar(20)    ")
      sb.Append(vbCrLf)
      sb.Append(" BEGIN      ")
      sb.Append(vbCrLf)
      sb.Append(" declare @MonName as varchar(20)     ")
      sb.Append(vbCrLf)
      sb.Append(" if @Mon= 1      ")
      sb.Append(vbCrLf)
      sb.Append("  set @MonName ='January'     ")
      sb.Append(vbCrLf)
      sb.Append(" else if @Mon= 2      ")
      sb.Append(vbCrLf)
      sb.Append("  set @MonName ='February'     ")
      sb.Append(vbCrLf)
      sb.Append(" else if @Mon= 3      ")
      sb.Append(vbCrLf)
      sb.Append("  set @MonName ='March'     ")
      sb.Append(vbCrLf)
      sb.Append(" else if @Mon= 4      ")
      sb.Append(vbCrLf)
      sb.Append("  set @MonName ='April'    ")
      sb.Append(vbCrLf)
      sb.Append(" else if @Mon= 5      ")
      sb.Append(vbCrLf)
      sb.Append("  set @MonName ='May'     ")
      sb.Append(vbCrLf)
      sb.Append(" else if @Mon= 6      ")
      sb.Append(vbCrLf)
      sb.Append("  set @MonName ='June'     ")
      sb.Append(vbCrLf)
      sb.Append(" else if @Mon= 7      ")
      sb.Append(vbCrLf)
      sb.Append("  set @MonName ='July'     ")
      sb.Append(vbCrLf)
      sb.Append(" else if @Mon= 8      ")
      sb.Append(vbCrLf)
      sb.Append("  set @MonName ='August'     ")
      sb.Append(vbCrLf)
      sb.Append(" else if @Mon= 9      ")
      sb.Append(vbCrLf)
      sb.Append("  set @MonName ='September'     ")
      sb.Append(vbCrLf)
      sb.Append(" else if @Mon= 10      ")
      sb.Append(vbCrLf)
      sb.Append("  set @MonName ='October'     ")
      sb.Append(vbCrLf)
      sb.Append(" else if @Mon= 11     ")
      sb.Append(vbCrLf)
      sb.Append("  set @MonName ='November'     ")
      sb.Append(vbCrLf)
      sb.Append(" else if @Mon= 12     ")
      sb.Append(vbCrLf)
      sb.Append("  set @MonName ='December'     ")
      sb.Append(vbCrLf)
      ' This length check comes after the if/else chain as a separate statement, so it applies to
      ' every month. A @Len of zero or less keeps the full name.
      sb.Append(" if @len>0      ")
      sb.Append(vbCrLf)
      sb.Append(" set @MonName =left(@MonName ,@len)      ")
      sb.Append(vbCrLf)
      sb.Append(" else     ")
      sb.Append(vbCrLf)
      sb.Append(" set @MonName =@MonName       ")
      sb.Append(vbCrLf)
      sb.Append("      ")
      sb.Append(vbCrLf)
      sb.Append(" return @MonName     ")
      sb.Append(vbCrLf)
      sb.Append("     ")
      sb.Append(vbCrLf)
      sb.Append("END   ")
      sb.Append(vbCrLf)

      Return sb.ToString
   End Function

   Public Function FnDeleteDataBaseScript(ByVal blnCreate As Boolean) As String
      Dim sb As New StringBuilder

      If blnCreate = True Then
         sb.Append("Create PROC  sbMaster.Usp_DeleteDataBase  ")
      Else
         sb.Append("Alter PROC  sbMaster.Usp_DeleteDataBase  ")
      End If

      sb.Append(vbCrLf)
      sb.Append(" @databaseName varchar(100)     ")
      sb.Append(vbCrLf)
      sb.Append("as  ")
      sb.Append(vbCrLf)
      sb.Append("declare @execSql nvarchar(1000)  ")
      sb.Append(vbCrLf)
      sb.Append("-- Set the database name for which to kill the connections     ")
      sb.Append(vbCrLf)
      sb.Append("--set @databaseName = 'myDatabase'   ")
      sb.Append(vbCrLf)
      sb.Append("    ")
      sb.Append(vbCrLf)
      sb.Append("set @execSql = ''      ")
      sb.Append(vbCrLf)
      ' The assignment inside the SELECT appends once for each matching row. CHAR(10) pads each
      ' spid to ten characters, so sessions 53 and 60 give "kill 53" and "kill 60" with padding
      ' between them. If no session matches, @execSql stays empty and nothing runs.
      sb.Append("select  @execSql = @execSql + 'kill ' + convert(char(10), spid) + ' '    ")
      sb.Append(vbCrLf)
      sb.Append("from    master.dbo.sysprocesses     ")
      sb.Append(vbCrLf)
      sb.Append("where   db_name(dbid) = @databaseName     ")
      sb.Append(vbCrLf)
      sb.Append("     and    ")
      sb.Append(vbCrLf)
      sb.Append("     DBID <> 0     ")
      sb.Append(vbCrLf)
      sb.Append("    and    ")
      sb.Append(vbCrLf)
      ' Leaves out the session running the procedure, because a session cannot kill itself.
      sb.Append("    spid <> @@spid     ")
      sb.Append(vbCrLf)
      sb.Append("exec sp_executesql @execSql  ")
      sb.Append(vbCrLf)

      Return sb.ToString
   End Function

   Public Function fnUpdatePPMasters() As Boolean
      Try
         Dim blnMasterUpdated As Boolean
         ' fnAttachConnection is called only when conn is closed. An already open conn is reused
         ' with whatever database it currently points at.
         If conn.State = ConnectionState.Closed Then
            fnAttachConnection(DataBaseType.Master, False)
            conn.Open()
         End If
         Return blnMasterUpdated
      Catch ex As Exception
         Return False
      Finally
         conn.Close()
      End Try
   End Function
   Public Sub prcSetPPMastersUpdated()
      Try
         If conn.State = ConnectionState.Closed Then
            fnAttachConnection(DataBaseType.Master, False)
            conn.Open()
         End If
      Catch ex As Exception
         ' Unlike the functions around it, this routine shows the error text to the user instead
         ' of returning a failure value.
         MsgBox(ex.Message)
      Finally
         conn.Close()
      End Try
   End Sub


   ''' <summary>
   ''' Runs Get_BrokerName as a text command. A bare procedure name as the first statement of a
   ''' batch executes that procedure. Returns its first result table, or Nothing when any step
   ''' throws.
   ''' </summary>
   Public Function fnGetBrokerName() As DataTable
      Try
         If conn.State = ConnectionState.Closed Then
            fnAttachConnection(DataBaseType.User, False)
            conn.Open()
         End If
         Dim strQry As String = "Get_BrokerName"
         Dim dt As DataTable = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strQry).Tables(0)
         Return dt
      Catch ex As Exception
         Return Nothing
      Finally
         conn.Close()
      End Try
   End Function

   Public Function fnGetReportsourceForScriptLedger() As DataTable
      Try
         If conn.State = ConnectionState.Closed Then
            fnAttachConnection(DataBaseType.User, False)
            conn.Open()
         End If

         Dim strQry As String
         ' blnUS88 chooses between two report procedures. Both receive the same three arguments:
         ' start date, end date and the criteria text.
         If blnUS88 = True Then
            ' MMM is written in the invariant culture and parsed by the server under the session
            ' language, so the two agree. The logins are created with us_english.
            ' Doubling quotes keeps strCriteria a single string literal.
            strQry = "Usp_getReportSourceForScriptLedgerNewforScLedforUS88  '" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "'   "
         Else
            strQry = "Usp_getReportSourceForScriptLedgerNew  '" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "'   "
         End If
         Dim dt As DataSet = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strQry)
         ' Only the first result table is returned; any further tables from the procedure are
         ' dropped.
         Dim dtData As DataTable = dt.Tables(0)
         Return dtData
      Catch ex As Exception
         Return Nothing
      Finally
         conn.Close()
      End Try
   End Function

   Property LedAcc() As String
      Get
         Return strLedAcc
      End Get
      Set(ByVal Value As String)
         strLedAcc = Value
      End Set
   End Property

   Property TDSEntry() As DataTable
      Get
         Return dtTDSEntry
      End Get
      Set(ByVal Value As DataTable)
         dtTDSEntry = Value
      End Set
   End Property

   Property GJV() As Boolean
      Get
         Return blnGJV
      End Get
      Set(Value As Boolean)
         blnGJV = Value
      End Set
   End Property
   Public Function fnGetCreditAcc() As DataTable
      Try
         If conn.State = ConnectionState.Closed Then
            fnAttachConnection(DataBaseType.User, False)
            conn.Open()
         End If
         ' intCompanyId is appended without quotes as the procedure's only argument.
         Dim strQry As String = "Usp_GetCreditAcc " & intCompanyId & "   "
         Dim dt As DataTable = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strQry).Tables(0)
         Return dt
      Catch ex As Exception
         Return Nothing
      Finally
         conn.Close()
      End Try
   End Function
   Public Function fnFillDataForTDSEntry() As DataSet
      Try
         If conn.State = ConnectionState.Closed Then
            fnAttachConnection(DataBaseType.User, False)
            conn.Open()
         End If
         ' Dates are sent as yyyyMMdd, a form SQL Server reads the same way whatever the session
         ' language or date format, unlike the dd-MMM-yyyy text used by the report query above.
         ' Single quotes in strACName are doubled so the name stays one string literal.
         Dim strQry As String = "Usp_GetDataForTDSEntry    " & intCompanyId & ", '" & Format(dtpSdate, "yyyyMMdd") & "','" & Format(dtpEDate, "yyyyMMdd") & "','" & Replace(strACName, "'", "''") & "'   "
         Dim dt As DataSet = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strQry)
         ' The whole DataSet is returned, not just its first table, so callers can read every
         ' result set the procedure produces.
         Return dt
      Catch ex As Exception
         Return Nothing
      Finally
         conn.Close()
      End Try
   End Function

End Class
