' Builds one SQLite file per profile and company: it copies a template database, fills its tables
' from SQL Server stored procedures, stamps a date and copies the result to an output folder. Main
' loads settings and command-line overrides into module fields and builds the connection string,
' so it must run before anything else. getOfflineProfiles registers table/procedure pairs and
' calls generateProfileDB for one given profile or for each profile flagged for offline use.
' generateProfileDB calls generateData once per pair, which combines getTableStructure, getData
' and generateInsertScript, and then calls updateDataFileDate.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SQLite
Imports System.IO
Imports System.Text
Imports System.Reflection

Module MainModule

    ''' <summary>
    ''' Connection settings come from My.Settings and can be replaced by command-line arguments in
    ''' Main. All four must be non-empty or the run stops before any work.
    ''' </summary>
    Dim strServer As String
    Dim strDatabase As String
    Dim strUserName As String
    Dim strPassword As String
    ''' <summary>
    ''' When this is filled from the command line, getOfflineProfiles builds the file for this
    ''' single profile and company instead of querying the flagged profiles.
    ''' </summary>
    Dim strMainProfileId As String
    Dim strMainCompanySeq As String
    ''' <summary>
    ''' Optional date parts passed on to the stored procedures. When a part is empty, the matching
    ''' part of today's date is used instead.
    ''' </summary>
    Dim strMainDateDay As String
    Dim strMainDateMonth As String
    Dim strMainDateYear As String
    ''' <summary>
    ''' Built once in Main and reused by the SQL Server connections in getOfflineProfiles and
    ''' getData.
    ''' </summary>
    Dim strConnectionString As String
    ''' <summary>
    ''' Source for each working copy and, through getTableStructure, the place the column lists are
    ''' read from, so its schema decides which columns get inserted.
    ''' </summary>
    Dim strTemplateDBFile As String
    ''' <summary>
    ''' Output folder. File names are appended directly, so a configured value must end with a path
    ''' separator.
    ''' </summary>
    Dim strDestinationDBFilePath As String
    ''' <summary>
    ''' Folder of the template file, including the trailing separator. Working copies are built here
    ''' before being copied to the output folder.
    ''' </summary>
    Dim strTemporaryPath As String
    ''' <summary>
    ''' Declared Friend, so it is visible across the assembly. Main sets it before the first
    ''' Logging.WriteLog call.
    ''' </summary>
    Friend strLogFile As String

    ''' <summary>
    ''' Ordered list of target-table and source-procedure pairs. getOfflineProfiles fills it, and
    ''' generateProfileDB processes the tables in this order for each profile.
    ''' </summary>
    Dim lst As New List(Of DataToSync)

    ''' <summary>
    ''' Returns 0 without doing anything when the server, database, user name or password ends up
    ''' empty. Returns 1 once the run has gone through, whether or not individual profiles or tables
    ''' failed.
    ''' </summary>
    Function Main() As Integer
        strTemplateDBFile = My.Settings.DBTemplateFile
        ' Each path setting falls back to a location beside the executable when it is left blank.
        If (String.IsNullOrEmpty(strTemplateDBFile)) Then strTemplateDBFile = My.Application.Info.DirectoryPath & "\template.db"

        strDestinationDBFilePath = My.Settings.DBOutputFolder
        If (String.IsNullOrEmpty(strDestinationDBFilePath)) Then strDestinationDBFilePath = My.Application.Info.DirectoryPath & "\"

        strLogFile = My.Settings.LogFile
        If (String.IsNullOrEmpty(strLogFile)) Then strLogFile = My.Application.Info.DirectoryPath & "\MobileOfflineDataLog.txt"

        ' Keeps everything up to and including the last backslash, so "C:\app\template.db" gives
        ' "C:\app\". A path with no backslash makes InStrRev return 0 and gives an empty string,
        ' so working copies land in the current directory.
        strTemporaryPath = Left(strTemplateDBFile, InStrRev(strTemplateDBFile, "\"))

        strServer = My.Settings.DBServer
        strDatabase = My.Settings.DBName
        strUserName = My.Settings.DBUsername
        strPassword = My.Settings.DBPassword

        ' With four or more arguments, the first four replace server, database, user and password.
        ' With exactly two, they set only the profile and company, and the credentials from the
        ' settings are kept.
        If (My.Application.CommandLineArgs.Count >= 4) Then
            strServer = My.Application.CommandLineArgs(0)
            strDatabase = My.Application.CommandLineArgs(1)
            strUserName = My.Application.CommandLineArgs(2)
            strPassword = My.Application.CommandLineArgs(3)
            ' The profile and company come from the fifth and sixth arguments only when there are
            ' at least six arguments. With exactly five, the fifth is ignored.
            If (My.Application.CommandLineArgs.Count > 5) Then
                strMainProfileId = My.Application.CommandLineArgs(4)
                strMainCompanySeq = My.Application.CommandLineArgs(5)
            End If
        ElseIf (My.Application.CommandLineArgs.Count = 2) Then
            strMainProfileId = My.Application.CommandLineArgs(0)
            strMainCompanySeq = My.Application.CommandLineArgs(1)
        End If
        ' A missing credential part stops the run before a connection string is built or anything
        ' is logged.
        If (String.IsNullOrEmpty(strServer)) Then Return 0
        If (String.IsNullOrEmpty(strDatabase)) Then Return 0
        If (String.IsNullOrEmpty(strUserName)) Then Return 0
        If (String.IsNullOrEmpty(strPassword)) Then Return 0
        ' Connection Timeout is in seconds, so opening a connection may wait up to 1000 seconds
        ' before failing.
        strConnectionString = "Data Source=" & strServer & ";Initial Catalog=" & strDatabase & ";Persist Security Info=True;User ID=" & strUserName & ";Password=" & strPassword & ";Connection Timeout=1000;"

        Logging.WriteLog("Starting")
        ' All generation happens inside this call. Errors are logged there and are not reported
        ' through Main's return value.
        getOfflineProfiles()
        Logging.WriteLog("Ending")

        Return 1

    End Function

    ''' <summary>
    ''' Registers the table/procedure pairs, then drives generateProfileDB either for
    ''' strMainProfileId or for each row of the offline-profile query. Missing date parts fall back
    ''' to today's date.
    ''' </summary>
    Private Sub getOfflineProfiles()
        Dim objCommand As SqlCommand
        Dim objConnection As SqlConnection
        Dim objData As Object

        Console.WriteLine("Statring")

        ' Each pair names a table in the template database and the stored procedure whose result
        ' fills it.
        lst.Add(New DataToSync("tbl_ActionTypes", "spwo_GetActionTypes"))
        lst.Add(New DataToSync("tbl_Banks", "spwo_getBanks"))
        lst.Add(New DataToSync("tbl_Client", "spwo_GetCustomers"))
        lst.Add(New DataToSync("tbl_ContactNames", "spwo_GetRpauxName"))
        lst.Add(New DataToSync("tbl_Currencies", "spwo_GetCurrencies"))
        lst.Add(New DataToSync("tbl_ExcludeCustomersItems", "spwo_getExcludeCustomersItems"))
        lst.Add(New DataToSync("tbl_InvoiceRate", "spwo_GetInvoiceRate"))
        lst.Add(New DataToSync("tbl_InvoiceType", "spwo_GetInvoiceTypes"))
        lst.Add(New DataToSync("tbl_ItemC", "spwo_GetItemc"))
        lst.Add(New DataToSync("tbl_ItemB", "spwo_GetItemB"))
        lst.Add(New DataToSync("tbl_Items", "spwo_GetItems"))
        lst.Add(New DataToSync("tbl_ItemsKits", "spwo_GetItemsKits"))
        lst.Add(New DataToSync("tbl_Menus", "spwo_getMenus"))
        lst.Add(New DataToSync("tbl_Parameters", "spwo_GetParams"))
        lst.Add(New DataToSync("tbl_Phones", "spwo_GetRpauxPhone"))
        lst.Add(New DataToSync("tbl_Pricelist", "spwo_GetPricelist"))
        lst.Add(New DataToSync("tbl_PromotionA", "spwo_GetPromotionA"))
        lst.Add(New DataToSync("tbl_PromotionPriority", "spwo_GetPromotionPriority"))
        lst.Add(New DataToSync("tbl_PromotionB", "spwo_GetPromotionB"))
        lst.Add(New DataToSync("tbl_PromotionByBracketQty", "spwo_GetPromotionByBracketQty"))
        lst.Add(New DataToSync("tbl_Reason", "spwo_GetReason"))
        lst.Add(New DataToSync("tbl_ReceiptInvoices", "spwo_GetReceiptInvoices"))
        lst.Add(New DataToSync("tbl_ReceiptMOP", "spwo_GetReceiptMop"))
        lst.Add(New DataToSync("tbl_SalesmanWarehouse", "spwo_GetSalesmanWarehouse"))
        lst.Add(New DataToSync("tbl_RetailInvMOP", "spwo_GetRetailInvMop"))
        lst.Add(New DataToSync("tbl_Sequences", "spwo_GetSequences"))
        lst.Add(New DataToSync("tbl_MaritalStatus", "spwo_GetMaritalStatus"))
        lst.Add(New DataToSync("tbl_Activity", "spwo_GetActivity"))
        lst.Add(New DataToSync("tbl_CustomerCategory", "spwo_GetCustomerCategory"))
        lst.Add(New DataToSync("tbl_TaxCategory", "spwo_GetTaxCategory"))
        lst.Add(New DataToSync("tbl_Country", "spwo_GetCountry"))
        lst.Add(New DataToSync("tbl_SalesmanRoutes", "spwo_GetSalesmanRoutes"))
        lst.Add(New DataToSync("tbl_Reports", "spwo_GetReports"))
        lst.Add(New DataToSync("tbl_ClientAddInfo", "spwo_GetCustomersAddInfo"))
        lst.Add(New DataToSync("tbl_MandatoryCatalogItems", "spwo_GetMandatoryCatalogItems"))

        'If the main profile/company is filled, execute only for that one
        If (Not strMainProfileId = "") Then
            Console.WriteLine("Generating Data Single Profile Method")
            Logging.WriteLog("Generating Data Single Profile Method")
            ' IIf evaluates both branches and returns Object. The chosen values are converted to
            ' String for the parameters here, and later to Integer by New Date.
            generateProfileDB(strMainProfileId, strMainCompanySeq, IIf(strMainDateDay <> "", strMainDateDay, Date.Today.Day), IIf(strMainDateMonth <> "", strMainDateMonth, Date.Today.Month), IIf(strMainDateYear <> "", strMainDateYear, Date.Today.Year))
        Else
            ' If the connection or the query fails, the error is logged, this table stays empty
            ' and the loop below processes zero profiles.
            Dim dtProfiles As New DataTable
            Try
                Console.WriteLine("Generating Data Offline Profiles Method")
                objConnection = New SqlClient.SqlConnection(strConnectionString)


                Console.WriteLine("Opening connection to database (" & strServer & "\" & strDatabase & ")")
                objConnection.Open()
                Console.WriteLine("Opening connection succeeded")
                ' Picks profiles whose offline flag is 1, treating a null flag as 0. Only fk_rg_id
                ' and fk_cmp_seq are read below.
                objCommand = New SqlClient.SqlCommand("select fk_rg_id, fk_cmp_seq, fk_Aux_id from swm_regprofilesParams where isNull(rgp_SDActivateOffline, 0) = 1", objConnection)
                objCommand.CommandType = CommandType.Text
                dtProfiles.Load(objCommand.ExecuteReader)
                objConnection.Close()
                objCommand = Nothing
                objConnection = Nothing
            Catch ex As Exception
                Console.WriteLine(ex.Message)
                Logging.WriteLog(ex.Message)
                If Not IsNothing(objConnection) Then objConnection.Close()
            End Try
            Console.WriteLine("Generate Data for " & dtProfiles.Rows.Count & " profile(s).")
            For Each objData In dtProfiles.Rows
                ' The profile id and company sequence come from the row as Object and are
                ' converted to String. The copy, fill and stamp steps catch their own errors, so
                ' the loop moves on to the next row after such a failure.
                generateProfileDB(objData("fk_rg_id"), objData("fk_cmp_seq"), IIf(strMainDateDay <> "", strMainDateDay, Date.Today.Day), IIf(strMainDateMonth <> "", strMainDateMonth, Date.Today.Month), IIf(strMainDateYear <> "", strMainDateYear, Date.Today.Year))
            Next
        End If


    End Sub

    ''' <summary>
    ''' Builds one profile file: copy the template, fill each table, stamp the date, copy the result
    ''' to the output folder and delete the working copy once it is copied.
    ''' </summary>
    Private Function generateProfileDB(ByVal strProfileId As String, ByVal strCompanySeq As String, ByVal strDay As String, ByVal strMonth As String, ByVal strYear As String) As Boolean
        Dim strSqliteDB As String
        Dim strSqliteConnectionString As String
        Dim item As DataToSync


        ' The file name is "<profile>_<company>.db"; for example, profile 12 and company 3 give
        ' "12_3.db". The same name is used in the working folder and the output folder, so a later
        ' run replaces the earlier file.
        strSqliteDB = strProfileId & "_" & strCompanySeq & ".db"

        ' A fresh copy of the template is made for each profile, after any leftover working copy
        ' is deleted, so every table starts with the template's contents.
        If Not copyFile(strTemplateDBFile, strTemporaryPath & strSqliteDB) Then Return False
        strSqliteConnectionString = "Data Source=" & strTemporaryPath & strSqliteDB & ";Version=3"

        Console.WriteLine("Generating Data for Profile #" & strProfileId & " Company #" & strCompanySeq)

        Console.WriteLine("Preparing db file: " & strSqliteDB)
        Logging.WriteLog("Preparing db file: " & strSqliteDB)

        For Each item In lst
            Console.WriteLine("- table " & item.OfflineTableName)
            ' The date is rebuilt from the string parts for each table, with the parts converted
            ' implicitly to Integer. A table whose fetch is empty or fails is logged, and the loop
            ' continues with the next table.
            generateData(item, strSqliteConnectionString, strProfileId, strCompanySeq, New Date(strYear, strMonth, strDay))
        Next

        ' Runs after all tables are filled, so the stamp is written last.
        updateDataFileDate(strSqliteConnectionString, strProfileId, strCompanySeq, New Date(strYear, strMonth, strDay))

        ' If the copy fails, the working copy stays in the template's folder.
        If Not copyFile(strTemporaryPath & strSqliteDB, strDestinationDBFilePath & strSqliteDB) Then Return False

        File.Delete(strTemporaryPath & strSqliteDB)

    End Function

    ''' <summary>
    ''' Deletes an existing destination before copying over it. Any failure, such as a missing
    ''' source, a locked file or a bad path, is logged and returned as False instead of being
    ''' thrown.
    ''' </summary>
    Private Function copyFile(ByVal strSource As String, ByVal strDestination As String) As Boolean
        Try
            If File.Exists(strDestination) Then
                File.Delete(strDestination)
            End If
            File.Copy(strSource, strDestination, True)
            Return True
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Logging.WriteLog(ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Batched variant of generateData. It expects the procedure result to carry a column named
    ''' sqlitefield holding one row's value list, already formatted as SQL, and joins up to 5000
    ''' such rows into one multi-row INSERT. Returns False when the fetch fails or returns no rows.
    ''' </summary>
    Private Function generateDataNewMethod(ByVal item As DataToSync, _
                                   ByVal strSqliteConnectionString As String,
                                ByVal strProfileId As String, _
                                ByVal strCompanySeq As String, _
                                ByVal dteDate As Date) As Boolean
        Dim dtData As DataTable
        Dim objSqliteCommand As SQLiteCommand
        Dim objSqliteConnection As SQLiteConnection
        Dim lstColumns As List(Of sqliteTableStructure)
        Dim strSqliteInsertScript As String = ""


        Try

            Console.WriteLine("getting data - item.Procedure")
            dtData = getData(item.Procedure, strProfileId, strCompanySeq, dteDate)
            Console.WriteLine("item.Procedure: " & dtData.Rows.Count & " records")

            If IsNothing(dtData) OrElse dtData.Rows.Count = 0 Then Return False
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return False
        End Try

        Console.WriteLine("Starting Sqlite process")
        objSqliteConnection = New SQLiteConnection()
        objSqliteCommand = New SQLiteCommand()

        Try

            '\ Create a new instance to hold the sqlite table structure, empty table
            lstColumns = New List(Of sqliteTableStructure)()

            '\ Define the .NET class structure to hold the Sqlite table structure from sqlite_master
            lstColumns = getTableStructure(item.OfflineTableName)

            '\ Assign the connection string to the Sqlite connection
            objSqliteConnection.ConnectionString = strSqliteConnectionString
            '\ Open the connection
            Console.WriteLine("Opening connection to sqlite db")
            objSqliteConnection.Open()
            Console.WriteLine("Connection opened")

            '\ Assign the connection to the global command object
            objSqliteCommand.Connection = objSqliteConnection

            '\ Clean the insert script
            strSqliteInsertScript = ""

            '\ Generate the script header
            strSqliteInsertScript = generateInsertScript(item.OfflineTableName, lstColumns, Nothing, True)
            ' Rows per INSERT statement. Larger values mean fewer statements but longer command
            ' texts.
            Dim intMaxRowInserts = 5000
            Dim lstInsertValues As New List(Of Object)
            Dim strInsertValues As String = ""
            ' These settings are applied to this connection before the batches run.
            objSqliteCommand.CommandText = "PRAGMA synchronous=ON"
            objSqliteCommand.ExecuteNonQuery()
            objSqliteCommand.CommandText = "PRAGMA count_changes=OFF"
            objSqliteCommand.ExecuteNonQuery()
            objSqliteCommand.CommandText = "PRAGMA synchronous"
            Dim objDa = New SQLiteDataAdapter(objSqliteCommand)
            Dim dtTable = New DataTable
            objDa.Fill(dtTable)
            objDa.Dispose()
            ' The batch count is the row count divided by the batch size, rounded up. For example,
            ' 12,001 rows give Int(2.4002) + 1 = 3 batches of 5000, 5000 and 2001 rows.
            For i As Integer = 1 To Int(dtData.Rows.Count / intMaxRowInserts) + IIf(dtData.Rows.Count Mod intMaxRowInserts <> 0, 1, 0)
                strInsertValues = ""
                lstInsertValues.Clear()
                'get data
                Dim dt = dtData.Rows.Cast(Of DataRow)().Skip((i - 1) * intMaxRowInserts).Take(intMaxRowInserts).CopyToDataTable()
                ' Wraps each prepared value list in parentheses and joins them with commas, giving
                ' "(...),(...)" to follow the VALUES header.
                lstInsertValues = (From row In dt.AsEnumerable()
                                      Select "(" & row("sqlitefield") & ")"
                                    ).ToList()
                strInsertValues = String.Join(",", lstInsertValues)


                Console.WriteLine("Begin (" & i & ") :" & Date.Now())
                ' The header lists the template's columns, so each sqlitefield value must hold the
                ' same number of values in the same order.
                objSqliteCommand.CommandText = strSqliteInsertScript & strInsertValues
                objSqliteCommand.ExecuteNonQuery()
                Console.WriteLine("End (" & i & ") :" & Date.Now())

            Next
            objSqliteConnection.Close()
            objSqliteConnection.Dispose()
            objSqliteCommand.Dispose()
            ' Returns True only after every batch has run. Any exception goes to the catch below,
            ' which closes the connection and prints the header; the function then falls through
            ' to the default value, False.
            Return True
        Catch ex As Exception


            '\ If the connection is open, close it...
            If Not IsNothing(objSqliteConnection) Then

                '\ Close the connection if it is in open status
                If objSqliteConnection.State = ConnectionState.Open Then
                    objSqliteConnection.Close()
                End If

                objSqliteConnection.Dispose()
            End If

            Console.WriteLine(ex.Message)
            Console.WriteLine(strSqliteInsertScript)

        End Try
    End Function

    ''' <summary>
    ''' Fills one table of a working copy: it fetches the rows from SQL Server, reads the column
    ''' list from the template, then inserts the rows one statement at a time inside one SQLite
    ''' transaction. Returns True on success; an empty result or an error leaves the table as copied
    ''' from the template.
    ''' </summary>
    Private Function generateData(ByVal item As DataToSync, _
                          ByVal strSqliteConnectionString As String,
                          ByVal strProfileId As String, _
                          ByVal strCompanySeq As String, _
                          ByVal dteDate As Date) As Boolean
        Dim objData As DataRow
        Dim dtData As DataTable
        Dim objSqliteCommand As SQLiteCommand
        Dim objSqliteConnection As SQLiteConnection
        Dim objSqliteTransaction As SQLiteTransaction
        Dim intCounter As Int64
        Dim lstColumns As List(Of sqliteTableStructure)
        Dim strSqliteInsertScript As String = ""
        Dim strInsertValue As String

        Logging.WriteLog("generateData")
        Try

            Console.WriteLine("getting data - item.Procedure")
            ' A failed fetch or an empty result ends in False here, before any SQLite connection
            ' is opened, so nothing is written to the table.
            dtData = getData(item.Procedure, strProfileId, strCompanySeq, dteDate)
            Console.WriteLine("item.Procedure: " & dtData.Rows.Count & " records")

            If IsNothing(dtData) OrElse dtData.Rows.Count = 0 Then Return False
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Logging.WriteLog(ex.Message)
            Return False
        End Try

        Console.WriteLine("Starting Sqlite process")
        Logging.WriteLog("generateData - getting data")
        objSqliteConnection = New SQLiteConnection()
        objSqliteCommand = New SQLiteCommand()
        Logging.WriteLog("generateData - declaring sqlite")
        Console.WriteLine(Date.Now)
        Try

            '\ Create a new instance to hold the sqlite table structure, empty table
            lstColumns = New List(Of sqliteTableStructure)()

            '\ Define the .NET class structure to hold the Sqlite table structure from sqlite_master
            lstColumns = getTableStructure(item.OfflineTableName)

            '\ Assign the connection string to the Sqlite connection
            objSqliteConnection.ConnectionString = strSqliteConnectionString
            '\ Open the connection
            Console.WriteLine("Opening connection to sqlite db")
            Logging.WriteLog("Opening connection to sqlite db")
            objSqliteConnection.Open()
            Console.WriteLine("Connection opened")
            Logging.WriteLog("Connection opened")

            '\ Assign the connection to the global command object
            objSqliteCommand.Connection = objSqliteConnection

            '\ Clean the insert script
            strSqliteInsertScript = ""

            '\ Generate the script header
            strSqliteInsertScript = generateInsertScript(item.OfflineTableName, lstColumns, Nothing, True)

            '\ Create the Sqlite transaction
            objSqliteTransaction = objSqliteConnection.BeginTransaction()

            ' All inserts for this table run after BeginTransaction and are committed together. A
            ' failing row rolls back the rows already inserted for this table, while tables filled
            ' earlier stay committed.
            intCounter = 0
            strInsertValue = ""
            For Each objData In dtData.Rows
                intCounter = intCounter + 1
                ' Each statement inserts one row: the shared header plus that row's "(...)" value
                ' list. Columns are matched by name between the procedure result and the template
                ' table.
                strInsertValue = generateInsertScript(item.OfflineTableName, lstColumns, objData, False)
                objSqliteCommand.CommandText = strSqliteInsertScript & strInsertValue
                objSqliteCommand.ExecuteNonQuery()
            Next

            '\ Commit the transaction
            objSqliteTransaction.Commit()

            '\ Close the connection
            objSqliteConnection.Close()

            '\ Dispose
            objSqliteConnection.Dispose()
            objSqliteTransaction.Dispose()
            objSqliteCommand.Dispose()

            Console.WriteLine(Date.Now)

            Return True

        Catch ex As Exception

            Logging.WriteLog(ex.Message)

            '\ Rollback the transaction, if it's not closed...
            If Not IsNothing(objSqliteTransaction) Then
                ' The transaction is set only when the failure came after BeginTransaction. An
                ' earlier failure, such as a missing column list, leaves it Nothing and skips the
                ' rollback.
                objSqliteTransaction.Rollback()
                objSqliteTransaction.Dispose()
            End If

            '\ If the connection is open, close it...
            If Not IsNothing(objSqliteConnection) Then

                '\ Close the connection if it is in open status
                If objSqliteConnection.State = ConnectionState.Open Then
                    objSqliteConnection.Close()
                End If

                objSqliteConnection.Dispose()
            End If

            Console.WriteLine(ex.Message)
            Console.WriteLine(strSqliteInsertScript)

        End Try
    End Function

    ''' <summary>
    ''' Stamps tbl_DBVersion in the working copy. The date part comes from dteDate in day/month/year
    ''' order, and the time part from the current clock in 12-hour form with an AM/PM marker. The
    ''' separator and the marker follow the current culture. Errors are printed to the console.
    ''' </summary>
    Private Function updateDataFileDate(ByVal strSqliteConnectionString As String, _
                          ByVal strProfileId As String, _
                          ByVal strCompanySeq As String, _
                          ByVal dteDate As Date) As Boolean
        Dim objSqliteCommand As SQLiteCommand
        Dim objSqliteConnection As SQLiteConnection
        Dim strSqliteInsertScript As String = ""

        Console.WriteLine("Update Data File Date")

        objSqliteConnection = New SQLiteConnection()
        objSqliteCommand = New SQLiteCommand()

        Console.WriteLine(Date.Now())

        Try

            '\ Assign the connection string to the Sqlite connection
            objSqliteConnection.ConnectionString = strSqliteConnectionString

            '\ Open the connection
            objSqliteConnection.Open()

            '\ Assign the connection to the global command object
            objSqliteCommand.Connection = objSqliteConnection

            '\ Update the update date on the DBVersion table
            objSqliteCommand.CommandText = " update tbl_DBVersion" & _
                " set updatedOn = '" & Format(dteDate, "dd/MM/yyyy") & " " & Format(Now, "hh:mm:ss tt") & "'"
            ' The UPDATE has no WHERE clause, so every row of tbl_DBVersion receives the same
            ' value.
            objSqliteCommand.ExecuteNonQuery()

            '\ Close the connection
            objSqliteConnection.Close()

            '\ Dispose
            objSqliteConnection.Dispose()
            objSqliteCommand.Dispose()

            Console.WriteLine(Date.Now())

            Return True

        Catch ex As Exception

            '\ If the connection is open, close it...
            If Not IsNothing(objSqliteConnection) Then

                '\ Close the connection if it is in open status
                If objSqliteConnection.State = ConnectionState.Open Then
                    objSqliteConnection.Close()
                End If

                objSqliteConnection.Dispose()
            End If

            Console.WriteLine(ex.Message)
            Console.WriteLine(strSqliteInsertScript)

        End Try
    End Function

    ''' <summary>
    ''' Builds either the "Insert into table (cols) Values " header, when blnOnlyHeader is True and
    ''' dr is ignored, or one "(v1, v2, ...)" value list from dr. Values follow the order of
    ''' lstOfColumns, so a header and value lists built from the same column list line up.
    ''' </summary>
    Private Function generateInsertScript(ByVal strTableName As String, _
                                  ByVal lstOfColumns As List(Of sqliteTableStructure), _
                                  ByVal dr As DataRow, _
                                  ByVal blnOnlyHeader As Boolean) As String
        Dim sbr As New StringBuilder
        Dim lstOfColumNames As List(Of String) = (From r In lstOfColumns
                                                  Select r.name).ToList

        Dim strColumns As String
        Dim i As Integer

        If blnOnlyHeader = True Then
            strColumns = String.Join(",", lstOfColumNames.ToArray())
            sbr.Append("Insert into " & strTableName & " (")
            sbr.Append(strColumns)
            sbr.Append(") Values ")
            Return sbr.ToString
        Else
            ' Every template column must exist under the same name in the procedure result,
            ' because the DataRow indexer throws when a column name is not found.
            sbr.Append("(")
            '\ Populate the values fields
            '\ The ordinal for the for determines the vars order (primary param of the data row) 
            For i = 0 To lstOfColumns.Count - 1

                '\ Add support for null fields
                If IsDBNull(dr(lstOfColumNames(i))) Then
                    ' A DBNull becomes the literal null, whatever the column type.
                    sbr.Append("null")

                Else

                    '\ Add support for string vals 
                    If lstOfColumns(i).type = "TEXT" Then
                        ' Only a declared type equal to "TEXT" is quoted, with embedded single
                        ' quotes doubled, so it's becomes 'it''s'. Other declared types, such as
                        ' VARCHAR(50), go through the unquoted branch.
                        sbr.Append("'" & Replace(dr(lstOfColumNames(i)), "'", "''") & "'")

                    Else

                        ' Numbers are written with a decimal point whatever the regional format.
                        sbr.Append(Convert.ToString(dr(lstOfColumNames(i)), Globalization.CultureInfo.InvariantCulture))

                    End If

                End If


                ' The last column closes the parenthesis and the others add ", ", so three columns
                ' give "('a', null, 2.5)".
                If i = (lstOfColumns.Count - 1) Then
                    sbr.Append(")")
                Else
                    sbr.Append(", ")
                End If

            Next
        End If

        Return sbr.ToString

    End Function

    Private Function getTableStructure(ByVal strTableName As String) As List(Of sqliteTableStructure)
        Dim strSqliteConnectionString As String
        Dim strSqliteCommandText As String
        Dim dtTableInfo As DataTable
        Try
            Console.WriteLine("Checking Sqlite table structure: " & strTableName & " (" & strTemplateDBFile & ")")
            Logging.WriteLog("Checking Sqlite table structure: " & strTableName & " (" & strTemplateDBFile & ")")

            strSqliteConnectionString = "Data Source=" & strTemplateDBFile & ";Version=3"
            Dim objSqliteConnection As New SQLiteConnection
            Dim objSqliteCommand As New SQLiteCommand

            '\ Declare the query
            strSqliteCommandText = "PRAGMA table_info ('" & strTableName & "')"

            '\ Assign the connection string to the Sqlite connection
            objSqliteConnection.ConnectionString = strSqliteConnectionString

            '\ Open the connection
            Console.WriteLine("Open Sqlite Connection to " & strTemplateDBFile)
            objSqliteConnection.Open()
            Console.WriteLine("Connection to " & strTemplateDBFile & " succeeded")

            '\ Assign the connection to the global command object
            objSqliteCommand.Connection = objSqliteConnection
            objSqliteCommand.CommandText = strSqliteCommandText

            Dim objDa = New SQLiteDataAdapter(objSqliteCommand)
            dtTableInfo = New DataTable
            objDa.Fill(dtTableInfo)
            objDa.Dispose()

            objSqliteConnection.Close()

            ' Drops the first column (cid 0), so inserts never supply it. For columns (id, code,
            ' name), only code and name are written.
            dtTableInfo.Rows(0).Delete()

            ' Delete only marks the row. AcceptChanges removes it from Rows, so ConvertDataTable
            ' never meets a deleted row.
            dtTableInfo.AcceptChanges()

            '\ Convert the data table into a .NET class object
            Dim lstSqliteClass As New List(Of sqliteTableStructure)
            lstSqliteClass = ConvertDataTable(Of sqliteTableStructure)(dtTableInfo)

            Return lstSqliteClass
        Catch ex As Exception
            Logging.WriteLog("getTableStructure: " & strTableName & ": " & ex.Message)
            Console.WriteLine(ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Produces one T per row, in row order, through GetItem, so the list keeps the template's
    ''' column order.
    ''' </summary>
    Private Function ConvertDataTable(Of T)(ByVal dt As DataTable) As List(Of T)
        ' define return list
        Dim lst As New List(Of T)()
        ' go through each row
        For Each dr As DataRow In dt.Rows
            ' add to the list
            Dim item = GetItem(Of T)(dr)
            lst.Add(item)
        Next

        ' return the list
        Return lst
    End Function

    ''' <summary>
    ''' Creates T with its parameterless constructor and copies each column value into the public
    ''' property whose name equals the column name. Columns without a matching property are skipped,
    ''' and values are assigned without conversion, so property types must accept the raw values.
    ''' </summary>
    Private Function GetItem(Of T)(ByVal dr As DataRow) As T
        'define the object of T for return
        Dim obj As Type = GetType(T)
        Dim temp As T = Activator.CreateInstance(Of T)()
        'run through the columns of the row
        For Each dc As DataColumn In dr.Table.Columns
            'run through the propertyinfo of the object (T)
            For Each pro As PropertyInfo In obj.GetProperties()
                'compare if propertyinfo equals the column's name
                If pro.Name = dc.ColumnName Then
                    'assign the column's value to the propertyinfo's value
                    pro.SetValue(temp, dr(dc.ColumnName), Nothing)
                Else
                    Continue For
                End If
            Next
        Next
        Return temp
    End Function

    ''' <summary>
    ''' Runs one stored procedure on SQL Server with company, profile and date parameters and loads
    ''' the whole result into memory. Returns Nothing after logging any error.
    ''' </summary>
    Private Function getData(ByVal strProcedure As String, ByVal strProfileId As String, ByVal strCompanySeq As String, ByVal dteDate As Date) As DataTable
        Dim objCommand As SqlCommand
        Dim objConnection As SqlConnection
        Dim dtData As DataTable

        Try

            dtData = New DataTable
            objConnection = New SqlClient.SqlConnection(strConnectionString)

            Logging.WriteLog("getData - " & strProcedure & " " & Date.Now)
            objConnection.Open()
            objCommand = New SqlClient.SqlCommand(strProcedure, objConnection)
            objCommand.CommandType = CommandType.StoredProcedure
            ' A value of 0 removes the command time limit, so long-running procedures are waited
            ' for.
            objCommand.CommandTimeout = 0
            ' String values go into Int parameters, and SqlClient converts them when the command
            ' runs. A non-numeric id therefore fails at execution and ends in the catch.
            objCommand.Parameters.Add("@intCmpSeq", SqlDbType.Int).Value = strCompanySeq
            objCommand.Parameters.Add("@intProfileID", SqlDbType.Int).Value = strProfileId
            objCommand.Parameters.Add("@dteDate", SqlDbType.DateTime).Value = dteDate
            dtData.Load(objCommand.ExecuteReader)
            objConnection.Close()
            objCommand = Nothing
            objConnection = Nothing

            Logging.WriteLog("getData - " & strProcedure & ":" & dtData.Rows.Count & " rows " & Date.Now)

            Return dtData

        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Logging.WriteLog("getData - " & strProcedure & ":" & ex.Message)
            If Not IsNothing(objConnection) Then objConnection.Close()
            Return Nothing
        End Try

    End Function

End Module
