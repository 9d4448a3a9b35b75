' Runs one pass of an EDI exchange between the ERP, reached through the Epicor.Mfg business
' objects, and two FTP hosts. Inbound purchase-order messages become sales orders, and
' confirmations, delivery notes and invoices are written as EDIFACT files and uploaded to the
' other host. Main loads settings, opens a log and logs in. GetFTPInformation then fills the host
' fields from the company record, and Main runs the import and the three exports in order. The
' import stores each message's raw text and file name on the order header, and the exports read
' them back. Each export marks sent documents with a UD39 row and skips marked ones.
Imports System
Imports System.IO
Imports System.IO.StreamWriter
Imports System.IO.StreamReader
Imports System.Runtime.InteropServices


Module Main
    ''' <summary>
    ''' The ERP session opened in Main. Every business object in this module is built on its
    ''' ConnectionPool, so none of the processing routines may run before login succeeds. Main
    ''' closes and disposes it at the end whenever it was created, including after an exception.
    ''' </summary>
    Dim newSession As Epicor.Mfg.Core.Session
    Dim IL As Epicor.Mfg.UI.FrameWork.ILaunch
    ''' <summary>
    ''' Log writer opened at the start of Main. WriteLine and Write copy each message into it, so it
    ''' has to be open before either is called. It is closed at the early single-instance exit and
    ''' at the end of Main.
    ''' </summary>
    Dim objFile As System.IO.StreamWriter

    ''' <summary>
    ''' Company ID from the settings file. It is set on the session and is the key GetFTPInformation
    ''' uses to read the company record.
    ''' </summary>
    Dim EpicorCompanyID As String
    Dim strSoltelio_FTPServer As String
    Dim strSoltelio_UserID As String
    Dim strSoltelio_UserPassword As String
    Dim strSoltelio_FTPFolder As String
    Dim strSoltelio_CustID As String
    ''' <summary>
    ''' Customer number resolved by GetCustNum from the inbound customer ID. The import assigns it
    ''' to the orders it writes, and each export filters its orders, shipments or invoices on it. A
    ''' customer ID with no match leaves it at 0.
    ''' </summary>
    Dim intSoltelio_CustNum As Integer

    ''' <summary>
    ''' Outbound host settings, filled from ShortChar01 to ShortChar04 of the company record. Each
    ''' of the three exports reconnects with them and uploads into the folder value.
    ''' </summary>
    Dim strHIT_FTPServer As String
    Dim strHIT_UserID As String
    Dim strHIT_UserPassword As String
    Dim strHIT_FTPFolder As String

    ''' <summary>
    ''' FTP clients that ConnectionFTPServer replaces with a new instance on every call. The first
    ''' is used by the order import, the second by the three exports.
    ''' </summary>
    Dim ftpSoltelio As NewFTP
    Dim ftpWeltaZo As NewFTP
    ''' <summary>
    ''' Log folder name from the settings. The processing routines join it to the current directory
    ''' for downloads, .err files and generated files, while Main checks and creates it as given.
    ''' The two agree when the value is a relative path.
    ''' </summary>
    Dim strLogFolder As String

    ''' <summary>
    ''' Settings from EDISetting.xml in the current directory. Only row 0 of table 0 is read, for
    ''' the columns LogFolder, CompanyID, AppServer, AppPort, EID and EPWD.
    ''' </summary>
    Dim dsSetting As New DataSet()
    ''' <summary>
    ''' Console row of the last line printed by WriteLine, counted from 0 below the two title rows;
    ''' cursor positioning uses iRow + 1 as that row. Example: the first WriteLine prints on row 2
    ''' and leaves iRow at 1, so SetCursorPosition(x, iRow + 1) targets row 2 again.
    ''' </summary>
    Dim iRow As Integer = 0
    Sub Main()

        ' The settings are read before anything else because the log folder comes from them. This
        ' read and the folder creation sit outside any Try, so a missing file or column ends the
        ' program before a log exists.
        dsSetting.ReadXml(System.Environment.CurrentDirectory & "\EDISetting.xml")
        If Not Directory.Exists(dsSetting.Tables(0).Rows(0).Item("LogFolder").ToString) Then
            Directory.CreateDirectory(dsSetting.Tables(0).Rows(0).Item("LogFolder").ToString)
        End If
        strLogFolder = dsSetting.Tables(0).Rows(0).Item("LogFolder").ToString
        ' The log file name carries the start time to the second, on the 24-hour clock ("HH").
        objFile = New System.IO.StreamWriter((dsSetting.Tables(0).Rows(0).Item("LogFolder").ToString & "\EDI" & Now.ToString("yyyyMMddHHmmss") & ".txt"))


        System.Console.Title = "EDI Processing Engine"
        System.Console.BackgroundColor = ConsoleColor.DarkGreen

        Dim strServer As String
        Dim strMessage As String = "EDI Processing Engine For Vantage 8.03.408x"
        ' Centers the title. The width difference divided by 2 is a Double, which Visual Basic
        ' rounds to the nearest even integer when converting to the Integer column. Example: an
        ' odd difference of 37 gives 18.5 and a column of 18.
        Console.SetCursorPosition((Console.WindowWidth - strMessage.Length) / 2, 0)
        Console.WriteLine(strMessage)

        strMessage = "Version 12.0625"
        Console.SetCursorPosition((Console.WindowWidth - strMessage.Length) / 2, 1)
        Console.WriteLine(strMessage)
        Console.BackgroundColor = ConsoleColor.Black

        ' GetProcessesByName includes this process, so an upper bound above 0 means at least two
        ' processes share the name and this one stops. Example: a single instance gets an array of
        ' length 1, upper bound 0, and carries on.
        strServer = System.Diagnostics.Process.GetCurrentProcess.ProcessName
        If System.Diagnostics.Process.GetProcessesByName(strServer).GetUpperBound(0) > 0 Then
            WriteLine("Program Running, Please tra again later.")
            ' The log file was already created above, so an aborted second instance still leaves a
            ' log that holds only this message.
            objFile.Close()
            Exit Sub
        End If

        WriteLine("Starting process ......")

        WriteLine("Reading login setting ......")

        ' The settings are read again into the same DataSet; every lookup below still takes row 0
        ' of table 0.
        dsSetting.ReadXml(System.Environment.CurrentDirectory & "\EDISetting.xml")

        strMessage = "Loging Vantage ... "
        WriteLine(strMessage)
        Try
            EpicorCompanyID = dsSetting.Tables(0).Rows(0).Item("CompanyID")
            Dim uri As String = "AppServerDC://" & dsSetting.Tables(0).Rows(0).Item("AppServer") & ":" & dsSetting.Tables(0).Rows(0).Item("AppPort")
            newSession = New Epicor.Mfg.Core.Session(dsSetting.Tables(0).Rows(0).Item("EID"), dsSetting.Tables(0).Rows(0).Item("EPWD"), uri)
            IL = New Epicor.Mfg.UI.FrameWork.ILauncher(newSession)
            ' The company is set on the session after the launcher is built. The same ID is then
            ' what GetFTPInformation reads the company record by.
            newSession.CompanyID = EpicorCompanyID

            Console.BackgroundColor = ConsoleColor.Red
            ' Writes "OK" on the row of the message just logged, since iRow + 1 is that row. The
            ' column is the message length plus 20, so "OK" lands after the text when the
            ' timestamp prefix added by WriteLine is at most 20 characters. Write with False then
            ' ends the console line without changing iRow, so the next WriteLine lands on the
            ' following row.
            Console.SetCursorPosition(strMessage.Length + 20, iRow + 1)
            Write("OK", False)
            Console.BackgroundColor = ConsoleColor.Black

            strMessage = "Get EDI FTP Server information ... "
            WriteLine(strMessage)
            ' The four steps run only when both hosts have server, user and password set. They run
            ' in this order because the exports read the raw message text and file name that the
            ' import stores on orders. They share one Try, so an exception that escapes one step
            ' skips the steps after it.
            If GetFTPInformation() = True Then
                Console.BackgroundColor = ConsoleColor.Red
                Console.SetCursorPosition(strMessage.Length + 20, iRow + 1)
                Write("OK", False)
                Console.BackgroundColor = ConsoleColor.Black

                WriteLine("Process Soltelio Orders.")
                Call ProcessSoltelioOrders()
                WriteLine("Process PO Comfirm File.")
                Call ProcessPOComfirm()
                WriteLine("Process Delivery Note File.")
                Call ProcessCustShip()
                WriteLine("Process AR Invoice File.")
                Call ProcessARInvoice()

            End If
        Catch ex As Exception
            ' Any exception from login, GetFTPInformation or a step is logged with its full text;
            ' logout below runs either way.
            WriteLine(ex.ToString)
        End Try

        strMessage = "Logout Vantage ... "
        WriteLine(strMessage)
        ' newSession is still Nothing when the Session constructor threw, and logout is then
        ' skipped.
        If newSession IsNot Nothing Then
            newSession.OnSessionClosing()
            newSession.Dispose()
        End If

        Console.BackgroundColor = ConsoleColor.Red
        Console.SetCursorPosition(strMessage.Length + 20, iRow + 1)
        Write("OK", False)
        Console.BackgroundColor = ConsoleColor.Black
        ' Closing the writer flushes the log. This has to stay the last use of objFile, because
        ' WriteLine and Write would fail on a closed writer.
        objFile.Close()
    End Sub

    ''' <summary>
    ''' Prefixes the current date and time and two spaces, and sends the line to both the console
    ''' and the log. It adds 1 to iRow so later cursor positioning can find the row just printed. It
    ''' needs objFile open.
    ''' </summary>
    Public Sub WriteLine(ByVal strLine As String)
        strLine = Now.ToString & "  " & strLine
        Console.WriteLine(strLine)
        objFile.WriteLine(strLine)
        iRow = iRow + 1
    End Sub

    ''' <summary>
    ''' Writes to the console and the log without counting a row. With bWriteTime True the text gets
    ''' the timestamp prefix and the console line stays open. With False the console line is ended;
    ''' the OK markers and progress rows are finished this way. In both cases the log receives the
    ''' text as a line of its own.
    ''' </summary>
    Public Sub Write(ByVal strLine As String, ByVal bWriteTime As Boolean)
        If bWriteTime Then strLine = Now.ToString & "  " & strLine
        Console.Write(strLine)
        objFile.WriteLine(strLine)
        If bWriteTime = False Then
            Console.WriteLine("")
        End If
    End Sub

    ''' <summary>
    ''' Creates each missing folder along a path written with forward slashes, up to its last slash;
    ''' the part after that slash, the file name in the caller's use, is not created. An empty or
    ''' blank path returns False at once. Example: "C:/app/log/f.txt" checks "C:/", "C:/app/" and
    ''' "C:/app/log/", creating any that Dir reports missing.
    ''' </summary>
    Public Function createMultiLevelFolder(ByVal path As String) As Boolean
        Dim firstIndex As Integer
        Dim folderName As String
        ' On error, control jumps to the handler at L0. The handler reports the error and resumes
        ' at the statement after the one that failed.
        On Error GoTo L0

        createMultiLevelFolder = False
        If Len(Trim(path)) = 0 Then Exit Function
        ' InStr is 1-based and returns 0 once no further slash remains, which ends the loop.
        firstIndex = InStr(1, path, "/")
        While firstIndex > 0
            folderName = Left(path, firstIndex)
            ' When the prefix is exactly "//", the start of a UNC path after the caller's slash
            ' conversion, the search jumps ahead twice. Because of this, the server level is never
            ' passed to Dir or MkDir. Example: for "//host/share/dir/f.txt" the prefix "//host/"
            ' is never checked, and the next folder checked is "//host/share/".
            If folderName = "//" Then
                firstIndex = InStr(firstIndex + 1, path, "/")
            ElseIf Dir(folderName, vbDirectory) = "" Then
                MkDir(folderName)
            End If
            firstIndex = InStr(firstIndex + 1, path, "/")
        End While
        createMultiLevelFolder = True
L0:
        ' Reached in two ways. Without an error the code falls through here after the result is
        ' set to True, Err.Number is 0 and the result is kept. After an error a message box shows
        ' the path and the error description, the result is set to False and Resume Next continues
        ' after the failing statement.
        If Err.Number <> 0 Then
            MsgBox("创建多级目录（" & path & "）时出错：" & Err.Description, vbInformation, "错误")
            createMultiLevelFolder = False
            Resume Next
        End If
    End Function

    ''' <summary>
    ''' Reads the company record for EpicorCompanyID. ShortChar01–04 go into the outbound host
    ''' fields, and ShortChar05–09 into the inbound host fields and customer ID; the customer number
    ''' is then resolved. Returns True only when both hosts have server, user and password; folders
    ''' may be blank. An exception inside the Try is logged and gives False.
    ''' </summary>
    Public Function GetFTPInformation() As Boolean
        Dim s As New Epicor.Mfg.BO.Company(newSession.ConnectionPool)
        Dim ds As New Epicor.Mfg.BO.CompanyDataSet()

        Try
            ds = s.GetByID(EpicorCompanyID)
            Dim NewRow As Epicor.Mfg.BO.CompanyDataSet.CompanyRow
            ' Only the first Company row of the returned DataSet is read.
            NewRow = CType(ds.Company.Rows(0), Epicor.Mfg.BO.CompanyDataSet.CompanyRow)

            strHIT_FTPServer = NewRow.ShortChar01
            strHIT_UserID = NewRow.ShortChar02
            strHIT_UserPassword = NewRow.ShortChar03
            strHIT_FTPFolder = NewRow.ShortChar04

            strSoltelio_FTPServer = NewRow.ShortChar05
            strSoltelio_UserID = NewRow.ShortChar06
            strSoltelio_UserPassword = NewRow.ShortChar07
            strSoltelio_FTPFolder = NewRow.ShortChar08
            strSoltelio_CustID = NewRow.ShortChar09

            ' The customer number is resolved before the completeness checks and is not checked
            ' here. A customer ID without a match leaves the customer number at 0 for every later
            ' query.
            intSoltelio_CustNum = GetCustNum(strSoltelio_CustID)

            ' The GoTo targets stay inside the same Try block. A failed check therefore logs one
            ' message and returns False without reaching the Catch.
            If strHIT_FTPServer = "" Then GoTo NotSetFTPDetail
            If strHIT_UserID = "" Then GoTo NotSetFTPDetail
            If strHIT_UserPassword = "" Then GoTo NotSetFTPDetail

            If strSoltelio_FTPServer = "" Then GoTo NotSetFTPDetail
            If strSoltelio_UserID = "" Then GoTo NotSetFTPDetail
            If strSoltelio_UserPassword = "" Then GoTo NotSetFTPDetail

            GetFTPInformation = True
            Exit Function

NotSetFTPDetail:
            WriteLine("FTP information not set complete.")
            GetFTPInformation = False
        Catch ex As Exception
            WriteLine(ex.ToString)
            GetFTPInformation = False
        End Try
    End Function

    ''' <summary>
    ''' Imports the inbound host's order files. Each qualifying .txt file is downloaded to the log
    ''' folder, and its order messages are parsed into header values and parallel per-line lists.
    ''' Each clean message becomes a new or updated sales order for the configured customer. Where
    ''' processing reaches the backup steps, the remote file is deleted and its local copy uploaded
    ''' to ErrorBackup or Backup. Parsing is by substring search, so it depends on the segments
    ''' coming in the order they are searched.
    ''' </summary>
    Public Sub ProcessSoltelioOrders()
        Dim strMessage As String
        strMessage = "Connecting to Soltelio FTP Server ... "
        WriteLine(strMessage)
        If ConnectionFTPServer("SOLTELIO", strSoltelio_FTPServer, strSoltelio_UserID, strSoltelio_UserPassword, strSoltelio_FTPFolder) = True Then

            Console.BackgroundColor = ConsoleColor.Red
            Console.SetCursorPosition(strMessage.Length + 20, iRow + 1)
            Write("OK", False)
            Console.BackgroundColor = ConsoleColor.Black

            Dim strFiles() As String = ftpSoltelio.GetFileList("*.*")

            Dim j As Integer = 0
            Dim ifiles As Integer = 0
            ' The first pass only counts the files the second pass will process, so progress can
            ' be shown as "n / total". The filter has to stay identical in both passes for the
            ' counts to match.
            For j = 0 To strFiles.Count - 1
                If Not strFiles(j) = "" Then
                    ' A name qualifies when ".TXT", in any case, appears after its first character
                    ' and IsLocalFileName accepts it. Example: "po1.txt" passes, while ".txt"
                    ' alone fails because the match is at index 0.
                    If strFiles(j).ToUpper.IndexOf(".TXT") > 0 AndAlso IsLocalFileName(strFiles(j)) Then
                        ifiles = ifiles + 1
                    End If
                End If
            Next

            Dim bOrdersEror As Boolean = False
            Dim ifiles_read As Integer = 0
            For j = 0 To strFiles.Count - 1

                If Not strFiles(j) = "" Then
                    If strFiles(j).ToUpper.IndexOf(".TXT") > 0 AndAlso IsLocalFileName(strFiles(j)) Then
                        ifiles_read = ifiles_read + 1
                        WriteLine("Process File " & ifiles_read & " / " & ifiles & " >> " & strFiles(j) & " ... ")
                        ' Makes sure the log folder exists under the current directory. The full
                        ' path is turned into forward slashes by doubling and then collapsing
                        ' them. createMultiLevelFolder stops at the last slash, so only folders
                        ' are created. Example: "C:\app\log\po1.txt" becomes "C:/app/log/po1.txt".
                        createMultiLevelFolder((System.Environment.CurrentDirectory & "\" & strLogFolder & "\" & strFiles(j)).Replace("\", "//").Replace("//", "/"))
                        ' The client is moved to the inbound folder before each download, because
                        ' the backup steps for the previous file leave it in Backup or
                        ' ErrorBackup.
                        ftpSoltelio.GotoDirectory(strSoltelio_FTPFolder, True)
                        ' Downloads into the log folder. The path is normalised to backslashes
                        ' with doubled ones collapsed, so a log folder value with forward slashes
                        ' or a trailing backslash still gives single separators.
                        ftpSoltelio.Download((System.Environment.CurrentDirectory & "\" & strLogFolder & "\").Replace("/", "\").Replace("\\", "\"), strFiles(j))
                        Dim fileReader As System.IO.StreamReader = New System.IO.StreamReader((System.Environment.CurrentDirectory & "\" & strLogFolder & "\" & strFiles(j)).Replace("/", "\").Replace("\\", "\"))
                        ' A fresh .err file is created beside the download, replacing any earlier
                        ' one, and collects every error message for this file.
                        Dim ErrWrite As System.IO.StreamWriter = New System.IO.StreamWriter((System.Environment.CurrentDirectory & "\" & strLogFolder & "\" & strFiles(j) & ".err").Replace("/", "\").Replace("\\", "\"), False)
                        ' The whole file is read at once. strContents is then cut from the front
                        ' as each field is taken, so each search starts after the previous field.
                        Dim strContents As String = fileReader.ReadToEnd()

                        ' The error flag is reset once per file, not per message. Once set, it
                        ' stays set for the rest of the file and decides where the file is moved.
                        bOrdersEror = False

                        Dim strPONumber As String = "", strOrderDate As String = "", strCurrencyCode As String = "", strPayTerms As String = ""
                        Dim strFOB As String = "", strReqDate As String = "", strRev As String = "", strDeliveryMethod As String = ""
                        ' One pass per order message. The loop continues while "BGM+105" appears
                        ' past position 0 of the remaining text, and each pass consumes that
                        ' message's header and line segments.
                        Do While strContents.IndexOf("BGM+105") > 0
                            Dim iEDIOrderLine As Integer = 0

                            ' One entry per EDI line, added in the same order, so index l in the
                            ' write loop refers to the same line in every list.
                            Dim arrList_OrderLine As ArrayList = New ArrayList()
                            Dim arrList_OrderLine_CustPart As ArrayList = New ArrayList()
                            Dim arrList_OrderLine_OurPart As ArrayList = New ArrayList()
                            Dim arrList_OrderLine_PartDesc As ArrayList = New ArrayList()
                            Dim arrList_OrderLine_Qty As ArrayList = New ArrayList()
                            Dim arrList_OrderLine_Amount As ArrayList = New ArrayList()
                            Dim arrList_OrderLine_Price As ArrayList = New ArrayList()
                            Dim arrList_OrderLine_Date As ArrayList = New ArrayList()
                            Dim arrList_OrderLine_UOM As ArrayList = New ArrayList()
                            Dim arrList_OrderLine_UOMCode As ArrayList = New ArrayList()
                            Dim arrList_OrderLine_Unit As ArrayList = New ArrayList()

                            Dim iStartPosition As Integer = 0
                            Dim iEndPosition As Integer = 0

                            ' strRev is the raw text of the current message, from the apostrophe
                            ' before BGM+105 up to the next such apostrophe or the end of the
                            ' text. The second search starts at iStartPosition + 8, the length of
                            ' "'BGM+105", so the current segment cannot match again. The text is
                            ' stored on the order as Character01 for the exports.
                            iStartPosition = strContents.IndexOf("'BGM+105")
                            iEndPosition = strContents.IndexOf("'BGM+105", iStartPosition + 8)

                            If iEndPosition > iStartPosition Then
                                strRev = strContents.Substring(iStartPosition, iEndPosition - iStartPosition)
                            Else
                                strRev = strContents.Substring(iStartPosition, strContents.Length - iStartPosition)
                            End If

                            Try

                                ' The order date sits between "'DTM+4:" (7 characters) and ":102".
                                ' Example: "'DTM+4:yyyyMMdd:102" yields the eight digits, which
                                ' the header write later splits into year, month and day.
                                iStartPosition = strContents.IndexOf("'DTM+4:") + 7
                                strContents = strContents.Substring(iStartPosition, strContents.Length - iStartPosition)
                                iEndPosition = strContents.IndexOf(":102")
                                If iEndPosition > 0 Then
                                    strOrderDate = strContents.Substring(0, iEndPosition)
                                Else
                                    strOrderDate = ""
                                    bOrdersEror = True
                                    WriteLine("Error: No order date.")
                                    ErrWrite.WriteLine("Error: No order date.")
                                End If

                                ' The PO number is taken from RFF+VN when that segment exists,
                                ' otherwise from RFF+CO, and runs to the next apostrophe; both
                                ' prefixes are 8 characters long.
                                If strContents.IndexOf("'RFF+VN:") >= 0 Then
                                    iStartPosition = strContents.IndexOf("'RFF+VN:") + 8
                                Else
                                    iStartPosition = strContents.IndexOf("'RFF+CO:") + 8
                                End If

                                strContents = strContents.Substring(iStartPosition, strContents.Length - iStartPosition)
                                iEndPosition = strContents.IndexOf("'")
                                If iEndPosition > 0 Then
                                    strPONumber = strContents.Substring(0, iEndPosition)
                                Else
                                    strPONumber = ""
                                    bOrdersEror = True
                                    WriteLine("Error: No order number.")
                                    ErrWrite.WriteLine("Error: No order number.")
                                End If


                                ' The currency code runs from after "'CUX+5:" to the next
                                ' apostrophe. A missing value is logged as an error but parsing
                                ' goes on, so one pass logs every header problem of the message.
                                iStartPosition = strContents.IndexOf("'CUX+5:") + 7
                                strContents = strContents.Substring(iStartPosition, strContents.Length - iStartPosition)
                                iEndPosition = strContents.IndexOf("'")
                                If iEndPosition > 0 Then
                                    strCurrencyCode = strContents.Substring(0, iEndPosition)
                                Else
                                    strCurrencyCode = ""
                                    bOrdersEror = True
                                    WriteLine("Error: No currency code.")
                                    ErrWrite.WriteLine("Error: No currency code.")
                                End If

                                If strCurrencyCode = "EUR" Then
                                    strCurrencyCode = "EUR"
                                End If

                                ' Payment terms run from after "'PAT+1+-" to the next apostrophe,
                                ' with ':' and '+' removed. Any value containing "45 DAYS", in any
                                ' case, is replaced by the code 45D. The result has to exist in
                                ' the terms table.
                                iStartPosition = strContents.IndexOf("'PAT+1+-") + 8
                                strContents = strContents.Substring(iStartPosition, strContents.Length - iStartPosition)
                                iEndPosition = strContents.IndexOf("'")
                                If iEndPosition > 0 Then
                                    strPayTerms = strContents.Substring(0, iEndPosition).Replace(":", "").Replace("+", "")
                                Else
                                    strPayTerms = ""
                                    bOrdersEror = True
                                    WriteLine("Error: No payment terms.")
                                    ErrWrite.WriteLine("Error: No payment terms.")
                                End If

                                If strPayTerms.ToUpper.IndexOf("45 DAYS") >= 0 Then
                                    strPayTerms = "45D"
                                End If

                                If Not VaildTerms(strPayTerms) Then
                                    bOrdersEror = True
                                    WriteLine("Error: Invalid payment terms." & strPayTerms)
                                    ErrWrite.WriteLine("Error: Invalid payment terms." & strPayTerms)
                                End If


                                ' Delivery terms follow "'TOD+6++". The only text mapped is "BY
                                ' TRUCK", in any case, which becomes TRUK; anything else becomes
                                ' blank. A blank value is neither validated nor written to the
                                ' order.
                                iStartPosition = strContents.IndexOf("'TOD+6++") + 8
                                strContents = strContents.Substring(iStartPosition, strContents.Length - iStartPosition)
                                iEndPosition = strContents.IndexOf("'")
                                If iEndPosition > 0 Then
                                    strFOB = strContents.Substring(0, iEndPosition).Replace(":", "").Replace("+", "")
                                Else
                                    strFOB = ""
                                End If

                                If strFOB.ToUpper = "BY TRUCK" Then
                                    strFOB = "TRUK"
                                Else
                                    strFOB = ""
                                End If

                                If Not strFOB = "" Then
                                    If Not VaildFOB(strFOB) Then
                                        bOrdersEror = True
                                        WriteLine("Error: Invalid delivery terms(FOB)." & strFOB)
                                        ErrWrite.WriteLine("Error: Invalid delivery terms(FOB)." & strFOB)
                                    End If
                                End If

                                ' The delivery method follows "'TDT+20++5:" (11 characters). Only
                                ' "EX WORKS", in any case, maps to EX, which must exist as a
                                ' ship-via code. Anything else becomes blank and leaves the
                                ' order's ship-via unchanged.
                                iStartPosition = strContents.IndexOf("'TDT+20++5:") + 11
                                strContents = strContents.Substring(iStartPosition, strContents.Length - iStartPosition)
                                iEndPosition = strContents.IndexOf("'")
                                If iEndPosition > 0 Then
                                    strDeliveryMethod = strContents.Substring(0, iEndPosition).Replace(":", "").Replace("+", "")
                                Else
                                    strDeliveryMethod = ""
                                End If

                                If strDeliveryMethod.ToUpper = "EX WORKS" Then
                                    strDeliveryMethod = "EX"
                                Else
                                    strDeliveryMethod = ""
                                End If

                                If Not strDeliveryMethod = "" Then
                                    If Not VaildShipVia(strDeliveryMethod) Then
                                        bOrdersEror = True
                                        WriteLine("Error: Invalid delivery method(Ship Via)." & strDeliveryMethod)
                                        ErrWrite.WriteLine("Error: Invalid delivery method(Ship Via)." & strDeliveryMethod)
                                    End If
                                End If

                                ' Line segments start after "'UNS+D", and strContents is cut there
                                ' so the line loop works on the detail part of the message.
                                iStartPosition = strContents.IndexOf("'UNS+D") + 6
                                strContents = strContents.Substring(iStartPosition, strContents.Length - iStartPosition)
                                ' A LIN segment belongs to this message when it comes before the
                                ' next "BGM+105", or when no further message follows. The loop
                                ' ends at the first LIN that belongs to the next message.
                                Do While (strContents.IndexOf("'LIN+") >= 0 And strContents.IndexOf("'LIN+") < strContents.IndexOf("BGM+105")) OrElse _
                                    (strContents.IndexOf("'LIN+") >= 0 And strContents.IndexOf("BGM+105") < 0)
                                    ' Each LIN yields the line number and the customer part.
                                    ' Example: in "'LIN+10++A-55:ZZ'", "10" comes before the first
                                    ' '+'. "++A-55" comes before the colon and gives "A-55" once
                                    ' the '+' signs are removed. "ZZ", up to the apostrophe, goes
                                    ' into the UOM list.
                                    iStartPosition = strContents.IndexOf("'LIN+") + 5
                                    strContents = strContents.Substring(iStartPosition, strContents.Length - iStartPosition)
                                    iEndPosition = strContents.IndexOf("+")
                                    Dim strValue As String
                                    If iEndPosition > 0 Then
                                        strValue = strContents.Substring(0, iEndPosition).Replace(":", "").Replace("+", "")
                                    Else
                                        strValue = ""
                                    End If
                                    strContents = strContents.Substring(iEndPosition, strContents.Length - iEndPosition)

                                    ' A missing or non-numeric line number stops the file at once.
                                    ' The reader and .err writer are closed and control jumps to
                                    ' NextFile, skipping the order write and the backup steps, so
                                    ' the remote file stays where it was.
                                    If strValue = "" OrElse Not (IsNumeric(strValue)) Then
                                        bOrdersEror = True
                                        WriteLine("Error: Order line '" & strValue & "' not is a numeric.")
                                        ErrWrite.WriteLine("Error: Order line '" & strValue & "' not is a numeric.")
                                        fileReader.Close()
                                        ErrWrite.Close()
                                        GoTo NextFile
                                    End If
                                    arrList_OrderLine.Add(strValue)

                                    'Get Cust/Our Part Number'
                                    iEndPosition = strContents.IndexOf(":")
                                    If iEndPosition > 0 Then
                                        strValue = strContents.Substring(0, iEndPosition).Replace(":", "").Replace("+", "")
                                    Else
                                        strValue = ""
                                    End If

                                    ' A customer part without a cross-reference to one of our
                                    ' parts is logged as an error. In that case no entry is added
                                    ' to the part and UOM lists for this line.
                                    If strValue = "" Then
                                        bOrdersEror = True
                                        WriteLine("Error: Not found customer part number.")
                                        ErrWrite.WriteLine("Error: Not found customer part number.")
                                    Else
                                        ' The item's own part number, found through the
                                        ' cross-reference, goes on the order line, while the
                                        ' customer's number goes to XPartNum.
                                        Dim strOurYelilPartNum As String = GetOurPartUseCustPart(intSoltelio_CustNum, strValue)
                                        If strOurYelilPartNum = "" Then
                                            bOrdersEror = True
                                            WriteLine("Error: Not found our part number. Customer Part: " & strValue)
                                            ErrWrite.WriteLine("Error: Not found our part number. Customer Part: " & strValue)
                                        Else
                                            iStartPosition = strContents.IndexOf(":") + 1
                                            strContents = strContents.Substring(iStartPosition, strContents.Length - iStartPosition)
                                            iEndPosition = strContents.IndexOf("'")
                                            If iEndPosition > 0 Then
                                                arrList_OrderLine_UOM.Add(strContents.Substring(0, iEndPosition).Replace(":", "").Replace("+", ""))
                                            Else
                                                arrList_OrderLine_UOM.Add("")
                                            End If
                                            arrList_OrderLine_CustPart.Add(strValue)
                                            arrList_OrderLine_OurPart.Add(strOurYelilPartNum)
                                        End If
                                    End If

                                    ' The description runs from after "'IMD+F+8+-::92:" (15
                                    ' characters) to the next "'QTY", with ':' and '+' removed; a
                                    ' missing one is stored as "".
                                    iStartPosition = strContents.IndexOf("'IMD+F+8+-::92:") + 15
                                    strContents = strContents.Substring(iStartPosition, strContents.Length - iStartPosition)
                                    iEndPosition = strContents.IndexOf("'QTY")
                                    If iEndPosition > 0 Then
                                        strValue = strContents.Substring(0, iEndPosition).Replace(":", "").Replace("+", "")
                                    Else
                                        strValue = ""
                                    End If
                                    If Not strValue = "" Then
                                        arrList_OrderLine_PartDesc.Add(strValue)
                                    Else
                                        arrList_OrderLine_PartDesc.Add("")
                                    End If

                                    'Get Part Qty'
                                    iStartPosition = strContents.IndexOf("'QTY+21:") + 8
                                    strContents = strContents.Substring(iStartPosition, strContents.Length - iStartPosition)
                                    ' The quantity runs from after "'QTY+21:" to the next colon,
                                    ' and the unit from there to the apostrophe. Example:
                                    ' "'QTY+21:25:PCE'" gives quantity "25" and unit "PCE".
                                    iEndPosition = strContents.IndexOf(":")
                                    If iEndPosition > 0 Then
                                        strValue = strContents.Substring(0, iEndPosition).Replace(":", "").Replace("+", "")
                                    Else
                                        strValue = ""
                                    End If

                                    ' A non-numeric quantity stops the file the same way as a bad
                                    ' line number: both streams are closed and control jumps to
                                    ' NextFile.
                                    If strValue = "" OrElse Not (IsNumeric(strValue)) Then
                                        bOrdersEror = True
                                        WriteLine("Error: Order Qty '" & strValue & "' not is a numeric.")
                                        ErrWrite.WriteLine("Error: Order Qty '" & strValue & "' not is a numeric.")
                                        fileReader.Close()
                                        ErrWrite.Close()
                                        GoTo NextFile
                                    End If

                                    iStartPosition = strContents.IndexOf(":") + 1
                                    strContents = strContents.Substring(iStartPosition, strContents.Length - iStartPosition)
                                    iEndPosition = strContents.IndexOf("'")
                                    If iEndPosition > 0 Then
                                        arrList_OrderLine_Unit.Add(strContents.Substring(0, iEndPosition).Replace(":", "").Replace("+", ""))
                                    Else
                                        arrList_OrderLine_Unit.Add("")
                                    End If
                                    arrList_OrderLine_Qty.Add(strValue)

                                    ' The request date is read from a copy of the text, so
                                    ' strContents is not advanced past it; the following searches
                                    ' still start after the quantity unit.
                                    iStartPosition = strContents.IndexOf("'DTM+2:") + 7
                                    Dim strContents_ReqDate As String = strContents.Substring(iStartPosition, strContents.Length - iStartPosition)
                                    iEndPosition = strContents_ReqDate.IndexOf(":102")
                                    If iEndPosition > 0 Then
                                        strValue = strContents_ReqDate.Substring(0, iEndPosition).Replace(":", "").Replace("+", "")
                                    Else
                                        strValue = ""
                                    End If
                                    ' A zero value skips the range check. Other values are
                                    ' compared as text against two yyyyMMdd bounds, which matches
                                    ' date order for eight-digit values. An out-of-range date
                                    ' stops the file like the numeric checks.
                                    If Not strValue = 0 Then
                                        If strValue < "19000101" OrElse strValue > "29991231" Then
                                            bOrdersEror = True
                                            WriteLine("Error: Order Line delivery date '" & strValue & "' not is a vaild date.")
                                            ErrWrite.WriteLine("Error: Order Line delivery date '" & strValue & "' not is a vaild date.")
                                            fileReader.Close()
                                            ErrWrite.Close()
                                            GoTo NextFile
                                        End If

                                    End If
                                    arrList_OrderLine_Date.Add(strValue)

                                    ' The line amount follows "'MOA+203:" and ends at "'PRI" or at
                                    ' the first colon, whichever comes first. Example: in
                                    ' "150.00'PRI+INF:2.5:PCE", "'PRI" is at index 6, before the
                                    ' colon at 14, so the amount is "150.00".
                                    iStartPosition = strContents.IndexOf("'MOA+203:") + 9
                                    strContents_ReqDate = strContents.Substring(iStartPosition, strContents.Length - iStartPosition)
                                    If strContents_ReqDate.IndexOf("'PRI") < strContents_ReqDate.IndexOf(":") Then
                                        iEndPosition = strContents_ReqDate.IndexOf("'PRI")
                                    Else
                                        iEndPosition = strContents_ReqDate.IndexOf(":")
                                    End If
                                    If iEndPosition > 0 Then
                                        strValue = strContents_ReqDate.Substring(0, iEndPosition).Replace(":", "").Replace("+", "")
                                    Else
                                        strValue = ""
                                    End If

                                    If strValue = "" OrElse Not (IsNumeric(strValue)) Then
                                        bOrdersEror = True
                                        WriteLine("Error: Order Line Amount '" & strValue & "' not is a numeric.")
                                        ErrWrite.WriteLine("Error: Order Line Amount '" & strValue & "' not is a numeric.")
                                        fileReader.Close()
                                        ErrWrite.Close()
                                        GoTo NextFile
                                    End If
                                    arrList_OrderLine_Amount.Add(strValue)

                                    ' The unit price follows "'PRI+INF:" up to the next colon and
                                    ' is read from a copy of the text. The part after the colon is
                                    ' kept as the price unit code. Example: "2.5:PCE'" gives price
                                    ' "2.5" and code "PCE".
                                    iStartPosition = strContents.IndexOf("'PRI+INF:") + 9
                                    strContents_ReqDate = strContents.Substring(iStartPosition, strContents.Length - iStartPosition)
                                    iEndPosition = strContents_ReqDate.IndexOf(":")
                                    If iEndPosition > 0 Then
                                        strValue = strContents_ReqDate.Substring(0, iEndPosition).Replace(":", "").Replace("+", "")
                                    Else
                                        strValue = ""
                                    End If
                                    If strValue = "" OrElse Not (IsNumeric(strValue)) Then
                                        bOrdersEror = True
                                        WriteLine("Error: Order Line Price '" & strValue & "' not is a numeric.")
                                        ErrWrite.WriteLine("Error: Order Line Price '" & strValue & "' not is a numeric.")
                                        fileReader.Close()
                                        ErrWrite.Close()
                                        GoTo NextFile
                                    End If

                                    iStartPosition = strContents_ReqDate.IndexOf(":") + 1
                                    strContents_ReqDate = strContents_ReqDate.Substring(iStartPosition, strContents_ReqDate.Length - iStartPosition)
                                    iEndPosition = strContents_ReqDate.IndexOf("'")
                                    If iEndPosition > 0 Then
                                        arrList_OrderLine_UOMCode.Add(strContents_ReqDate.Substring(0, iEndPosition).Replace(":", "").Replace("+", ""))
                                    Else
                                        arrList_OrderLine_UOMCode.Add("")
                                    End If

                                    arrList_OrderLine_Price.Add(strValue)

                                    ' Counts the lines parsed for this message; a message without
                                    ' any line is not written to the ERP.
                                    iEDIOrderLine = iEDIOrderLine + 1

                                Loop
                            Catch ex As Exception
                                ' Any exception during parsing flags the file and logs the
                                ' exception text to both the run log and the .err file.
                                bOrdersEror = True
                                WriteLine("Error: " & ex.ToString)
                                ErrWrite.WriteLine("Error: " & ex.ToString)
                            End Try

                            ' This check comes before the ERP write, so nothing from a flagged
                            ' message or from later messages in the file reaches an order. Orders
                            ' from earlier messages in the same file have already been written.
                            If bOrdersEror = True Then
                                fileReader.Close()
                                fileReader.Dispose()
                                ErrWrite.Close()
                                ErrWrite.Dispose()
                                ' The remote file is deleted first. The local copy and its .err
                                ' log are then uploaded into ErrorBackup, which is created when it
                                ' cannot be entered. The upload runs only if the folder can be
                                ' entered after that.
                                ftpSoltelio.Delete(strFiles(j))
                                If Not ftpSoltelio.GotoDirectory(strSoltelio_FTPFolder & "/ErrorBackup", True) Then
                                    If ftpSoltelio.MakeDir(strSoltelio_FTPFolder & "/ErrorBackup") = True Then
                                        If ftpSoltelio.GotoDirectory(strSoltelio_FTPFolder & "/ErrorBackup", True) = True Then
                                            ftpSoltelio.Upload(System.Environment.CurrentDirectory & "\" & strLogFolder & "\" & strFiles(j))
                                            ftpSoltelio.Upload(System.Environment.CurrentDirectory & "\" & strLogFolder & "\" & strFiles(j) & ".err")
                                        End If
                                    End If
                                Else
                                    ftpSoltelio.Upload(System.Environment.CurrentDirectory & "\" & strLogFolder & "\" & strFiles(j))
                                    ftpSoltelio.Upload(System.Environment.CurrentDirectory & "\" & strLogFolder & "\" & strFiles(j) & ".err")
                                End If
                                GoTo NextFile
                            End If

                            If iEDIOrderLine > 0 Then
                                Dim OrderEntry As New Epicor.Mfg.BO.SalesOrder(newSession.ConnectionPool)
                                Dim OrderEntryDs As New Epicor.Mfg.BO.SalesOrderDataSet()
                                Dim OrderNumberDs As New Epicor.Mfg.BO.OrderHedListDataSet()
                                Dim bNewOrder As Boolean = False
                                Try
                                    Dim bLastOrderEntryValue As Boolean = False
                                    ' Looks for an existing order of this customer with the same
                                    ' PO number, doubling apostrophes so the number stays inside
                                    ' the quoted literal; a match is updated, otherwise a new
                                    ' order is created. Example: PO "A'1" is queried as 'A''1'.
                                    OrderNumberDs = OrderEntry.GetList("CustNum = " & intSoltelio_CustNum & " And PONum = '" & Replace(strPONumber, "'", "''") & "'", 0, 0, bLastOrderEntryValue)
                                    If OrderNumberDs.Tables(0).Rows.Count <= 0 Then
                                        strMessage = "New Oder ..."

                                        ' For a new order, the customer ID is set and passed
                                        ' through ChangeSoldToID before any other field is
                                        ' touched.
                                        OrderEntry.GetNewOrderHed(OrderEntryDs)
                                        OrderEntryDs.Tables("OrderHed").Rows(0).BeginEdit()
                                        OrderEntryDs.Tables("OrderHed").Rows(0).Item("CustomerCustID") = strSoltelio_CustID
                                        OrderEntryDs.Tables("OrderHed").Rows(0).EndEdit()
                                        OrderEntry.ChangeSoldToID(OrderEntryDs)
                                        bNewOrder = True
                                    Else
                                        ' An existing order is loaded by the order number of the
                                        ' first matching row.
                                        strMessage = "Update Order: " & OrderNumberDs.Tables(0).Rows(0).Item("OrderNum") & " ..."
                                        OrderEntryDs = OrderEntry.GetByID(OrderNumberDs.Tables(0).Rows(0).Item("OrderNum"))
                                    End If
                                    WriteLine(strMessage)

                                    ' Currency is set in its own edit and passed through
                                    ' ChangeCurrencyCode before the other header fields are set.
                                    OrderEntryDs.Tables("OrderHed").Rows(0).BeginEdit()
                                    OrderEntryDs.Tables("OrderHed").Rows(0).Item("CurrencyCode") = strCurrencyCode
                                    OrderEntryDs.Tables("OrderHed").Rows(0).EndEdit()
                                    OrderEntry.ChangeCurrencyCode(OrderEntryDs)

                                    OrderEntryDs.Tables("OrderHed").Rows(0).BeginEdit()
                                    OrderEntryDs.Tables("OrderHed").Rows(0).Item("CustNum") = intSoltelio_CustNum
                                    OrderEntryDs.Tables("OrderHed").Rows(0).Item("CustomerCustID") = strSoltelio_CustID
                                    ' Blank terms, ship-via and FOB are not written, so an updated
                                    ' order keeps its current values for them.
                                    If Not strPayTerms = "" Then OrderEntryDs.Tables("OrderHed").Rows(0).Item("TermsCode") = strPayTerms
                                    If Not strDeliveryMethod = "" Then
                                        OrderEntryDs.Tables("OrderHed").Rows(0).Item("ShipViaCode") = strDeliveryMethod
                                    End If
                                    If Not strFOB = "" Then
                                        OrderEntryDs.Tables("OrderHed").Rows(0).Item("FOB") = strFOB
                                    End If

                                    OrderEntryDs.Tables("OrderHed").Rows(0).Item("CurrencyCode") = strCurrencyCode
                                    ' The order date is built from the yyyyMMdd text: characters
                                    ' 0–3 are the year, 4–5 the month and 6–7 the day.
                                    OrderEntryDs.Tables("OrderHed").Rows(0).Item("OrderDate") = DateSerial(strOrderDate.Substring(0, 4), strOrderDate.Substring(4, 2), strOrderDate.Substring(6, 2))
                                    OrderEntryDs.Tables("OrderHed").Rows(0).Item("PONum") = strPONumber
                                    ' Number01 counts how many times an import has written this
                                    ' order; each write adds one.
                                    OrderEntryDs.Tables("OrderHed").Rows(0).Item("Number01") = OrderEntryDs.Tables("OrderHed").Rows(0).Item("Number01") + 1
                                    ' ShortChar01 holds the source file name and Character01 the
                                    ' raw message, and the exports select or check orders by these
                                    ' two fields. EDIReady is cleared, so the confirmation export,
                                    ' which takes only EDIReady orders, skips this one until the
                                    ' flag is set again.
                                    OrderEntryDs.Tables("OrderHed").Rows(0).Item("ShortChar01") = strFiles(j)
                                    OrderEntryDs.Tables("OrderHed").Rows(0).Item("Character01") = strRev
                                    OrderEntryDs.Tables("OrderHed").Rows(0).Item("EDIReady") = False
                                    OrderEntryDs.Tables("OrderHed").Rows(0).EndEdit()
                                    ' The header is saved before the lines. GetNewOrderDtl below
                                    ' reads the order number from the header after this save.
                                    OrderEntry.Update(OrderEntryDs)


                                    ' Lines are matched to existing order lines by Number01, which
                                    ' holds the EDI line number. A re-sent order therefore updates
                                    ' the same lines instead of adding new ones.
                                    For l = 0 To arrList_OrderLine.Count - 1
                                        Dim iRow As Integer = -1
                                        For k = 0 To OrderEntryDs.Tables("OrderDtl").Rows.Count - 1
                                            If Integer.Parse(OrderEntryDs.Tables("OrderDtl").Rows(k).Item("Number01").ToString) = Integer.Parse(arrList_OrderLine.Item(l)) Then
                                                iRow = k
                                                Exit For
                                            End If
                                        Next

                                        ' Without a match a new line is added; it is the last row
                                        ' of OrderDtl.
                                        If iRow < 0 Then
                                            OrderEntry.GetNewOrderDtl(OrderEntryDs, OrderEntryDs.Tables("OrderHed").Rows(0).Item("OrderNum"))
                                            iRow = OrderEntryDs.OrderDtl.Rows.Count - 1
                                        End If

                                        ' ChangePartNum runs only when the part differs from the
                                        ' one already on the line.
                                        If Not OrderEntryDs.Tables("OrderDtl").Rows(iRow).Item("PartNum") = arrList_OrderLine_OurPart.Item(l) Then
                                            OrderEntryDs.Tables("OrderDtl").Rows(iRow).BeginEdit()
                                            OrderEntryDs.Tables("OrderDtl").Rows(iRow).Item("PartNum") = arrList_OrderLine_OurPart.Item(l)
                                            OrderEntryDs.Tables("OrderDtl").Rows(iRow).EndEdit()
                                            OrderEntry.ChangePartNum(OrderEntryDs, False)
                                        End If


                                        ' These fields are what the exports read back. XPartNum
                                        ' holds the customer part and Number01 the EDI line
                                        ' number, and CheckBox01 marks the line as coming from
                                        ' EDI. ShortChar01 to ShortChar03 hold the units taken
                                        ' from LIN, QTY and PRI, and Character01 the description.
                                        ' LineDesc is filled only when empty, keeping a
                                        ' description already on the line.
                                        OrderEntryDs.Tables("OrderDtl").Rows(iRow).BeginEdit()
                                        OrderEntryDs.Tables("OrderDtl").Rows(iRow).Item("PartNum") = arrList_OrderLine_OurPart.Item(l)
                                        OrderEntryDs.Tables("OrderDtl").Rows(iRow).Item("XPartNum") = arrList_OrderLine_CustPart.Item(l)
                                        If OrderEntryDs.Tables("OrderDtl").Rows(iRow).Item("LineDesc") = "" Then
                                            OrderEntryDs.Tables("OrderDtl").Rows(iRow).Item("LineDesc") = arrList_OrderLine_PartDesc.Item(l)
                                        End If
                                        OrderEntryDs.Tables("OrderDtl").Rows(iRow).Item("SellingQuantity") = arrList_OrderLine_Qty.Item(l)
                                        OrderEntryDs.Tables("OrderDtl").Rows(iRow).Item("Number01") = Integer.Parse(arrList_OrderLine.Item(l))
                                        OrderEntryDs.Tables("OrderDtl").Rows(iRow).Item("CheckBox01") = True
                                        OrderEntryDs.Tables("OrderDtl").Rows(iRow).Item("ShortChar01") = arrList_OrderLine_UOM.Item(l)
                                        OrderEntryDs.Tables("OrderDtl").Rows(iRow).Item("ShortChar02") = arrList_OrderLine_Unit.Item(l)
                                        OrderEntryDs.Tables("OrderDtl").Rows(iRow).Item("ShortChar03") = arrList_OrderLine_UOMCode.Item(l)
                                        OrderEntryDs.Tables("OrderDtl").Rows(iRow).Item("Character01") = arrList_OrderLine_PartDesc.Item(l)
                                        OrderEntryDs.Tables("OrderDtl").Rows(iRow).EndEdit()
                                        ' Each line is saved before its price and date are
                                        ' changed, and saved again after each of those changes.
                                        OrderEntry.Update(OrderEntryDs)

                                        ' The price goes through ChangeUnitPrice only when it
                                        ' differs from the one on the line.
                                        If Not OrderEntryDs.Tables("OrderDtl").Rows(iRow).Item("DocUnitPrice") = arrList_OrderLine_Price.Item(l) Then
                                            OrderEntryDs.Tables("OrderDtl").Rows(iRow).BeginEdit()
                                            OrderEntryDs.Tables("OrderDtl").Rows(iRow).Item("DocUnitPrice") = arrList_OrderLine_Price.Item(l)
                                            OrderEntryDs.Tables("OrderDtl").Rows(iRow).EndEdit()
                                            OrderEntry.ChangeUnitPrice(OrderEntryDs)
                                            OrderEntry.Update(OrderEntryDs)
                                        End If

                                        ' An empty or "0" date leaves the line's dates alone.
                                        ' Otherwise RequestDate and NeedByDate both get it, and
                                        ' ChangeNeedByDate runs before the save.
                                        If Not arrList_OrderLine_Date.Item(l) = "" Then
                                            If Not arrList_OrderLine_Date.Item(l) = "0" Then
                                                OrderEntryDs.Tables("OrderDtl").Rows(iRow).BeginEdit()
                                                OrderEntryDs.Tables("OrderDtl").Rows(iRow).Item("RequestDate") = DateSerial(arrList_OrderLine_Date.Item(l).Substring(0, 4), arrList_OrderLine_Date.Item(l).Substring(4, 2), arrList_OrderLine_Date.Item(l).Substring(6, 2))
                                                OrderEntryDs.Tables("OrderDtl").Rows(iRow).Item("NeedByDate") = DateSerial(arrList_OrderLine_Date.Item(l).Substring(0, 4), arrList_OrderLine_Date.Item(l).Substring(4, 2), arrList_OrderLine_Date.Item(l).Substring(6, 2))
                                                OrderEntryDs.Tables("OrderDtl").Rows(iRow).EndEdit()
                                                OrderEntry.ChangeNeedByDate(OrderEntryDs, "OrderDtl")
                                                OrderEntry.Update(OrderEntryDs)
                                            End If
                                        End If

                                    Next
                                Catch ex As Exception
                                    ' On a failure, an order this run created and that already has
                                    ' a number is deleted, so no partly written new order remains.
                                    ' An existing order being updated keeps whatever was saved
                                    ' before the error.
                                    If bNewOrder AndAlso OrderEntryDs.Tables("OrderHed").Rows(0).Item("OrderNum") <> 0 Then
                                        OrderEntry.DeleteByID(OrderEntryDs.Tables("OrderHed").Rows(0).Item("OrderNum"))
                                    End If
                                    WriteLine("Error: " & ex.ToString)
                                    bOrdersEror = True
                                    ' Jumps to the next file with the error flag set. This skips
                                    ' the closing of the reader and the .err file and the backup
                                    ' steps, so the remote file stays in place.
                                    GoTo NextFile
                                End Try
                            End If

                        Loop
                        ' Reached once every message in the file has been handled. The streams are
                        ' closed before the uploads, so the local file and the .err log are
                        ' complete.
                        fileReader.Close()
                        fileReader.Dispose()
                        ErrWrite.Close()
                        ErrWrite.Dispose()
                        If bOrdersEror = True Then
                            ftpSoltelio.Delete(strFiles(j))
                            If Not ftpSoltelio.GotoDirectory(strSoltelio_FTPFolder & "/ErrorBackup", True) Then
                                If ftpSoltelio.MakeDir(strSoltelio_FTPFolder & "/ErrorBackup") = True Then
                                    If ftpSoltelio.GotoDirectory(strSoltelio_FTPFolder & "/ErrorBackup", True) = True Then
                                        ftpSoltelio.Upload(System.Environment.CurrentDirectory & "\" & strLogFolder & "\" & strFiles(j))
                                    End If
                                End If
                            Else
                                ftpSoltelio.Upload(System.Environment.CurrentDirectory & "\" & strLogFolder & "\" & strFiles(j))
                                ftpSoltelio.Upload(System.Environment.CurrentDirectory & "\" & strLogFolder & "\" & strFiles(j) & ".err")
                            End If
                        Else
                            ' A clean file is deleted on the host, and its local copy is uploaded
                            ' to Backup, which is created when it cannot be entered. The local
                            ' copy also stays in the log folder.
                            ftpSoltelio.Delete(strFiles(j))
                            If Not ftpSoltelio.GotoDirectory(strSoltelio_FTPFolder & "/Backup", True) Then
                                If ftpSoltelio.MakeDir(strSoltelio_FTPFolder & "/Backup") = True Then
                                    If ftpSoltelio.GotoDirectory(strSoltelio_FTPFolder & "/Backup", True) = True Then
                                        ftpSoltelio.Upload(System.Environment.CurrentDirectory & "\" & strLogFolder & "\" & strFiles(j))
                                    End If
                                End If
                            Else
                                ftpSoltelio.Upload(System.Environment.CurrentDirectory & "\" & strLogFolder & "\" & strFiles(j))
                            End If
                        End If
                    End If
                End If

' Every early exit for a file jumps here, so the loop moves on to the next name.
NextFile:
            Next

            strMessage = "Logout FTP Server ... "
            WriteLine(strMessage)

            Console.BackgroundColor = ConsoleColor.Red
            Console.SetCursorPosition(strMessage.Length + 20, iRow + 1)
            Write("OK", False)
            Console.BackgroundColor = ConsoleColor.Black
        Else
            WriteLine("Can' t connect to Soltelio FTP Server.")
        End If
    End Sub

    ''' <summary>
    ''' Exports an order response for each EDI-sourced order of the customer that is marked EDIReady
    ''' and has no ORDER record in UD39. Each response is built from the order's saved raw message
    ''' and its EDI lines and written to Ordrsp_&lt;order&gt;.txt in the log folder. It is then
    ''' uploaded to the outbound folder and recorded in UD39, so later runs skip it.
    ''' </summary>
    Public Sub ProcessPOComfirm()
        Dim strMessage As String
        strMessage = "Connecting to WeltaZo FTP Server ... "
        WriteLine(strMessage)

        If ConnectionFTPServer("WELTAZO", strHIT_FTPServer, strHIT_UserID, strHIT_UserPassword, strHIT_FTPFolder) = True Then
            Console.BackgroundColor = ConsoleColor.Red
            Console.SetCursorPosition(strMessage.Length + 20, iRow + 1)
            Write("OK", False)
            Console.BackgroundColor = ConsoleColor.Black
            ' Counts the row below the OK marker, which the progress text in the loop overwrites
            ' for each order.
            iRow = iRow + 1

            Dim bOrdersEror As Boolean = False
            Dim OrderEntry As New Epicor.Mfg.BO.SalesOrder(newSession.ConnectionPool)
            Dim OrderEntryDs As New Epicor.Mfg.BO.SalesOrderDataSet()
            Dim OrderNumberDs As New Epicor.Mfg.BO.OrderHedListDataSet()
            Dim ud39Entry As New Epicor.Mfg.BO.UD39(newSession.ConnectionPool)
            Dim ud39EntryDs As New Epicor.Mfg.BO.UD39DataSet()
            Dim ud39EntryListDs As New Epicor.Mfg.BO.UD39ListDataSet()
            Dim arrayOrderLine() As DataRow
            bOrdersEror = False

            Dim strOrderContents As String = ""
            Dim j As Integer = 0
            Dim k As Integer = 0
            Dim l As Integer = 0

            ' Only orders with a PO number, a source file name in ShortChar01, raw message text in
            ' Character01 and EDIReady set are picked up.
            OrderNumberDs = OrderEntry.GetList("CustNum = " & intSoltelio_CustNum & " And PONum <> '' And ShortChar01 <> '' And Character01 <> '' And EDIReady = True", 0, 0, False)
            ' The sent records are read once before the loop, so records added during this run
            ' take effect only in later runs.
            ud39EntryListDs = ud39Entry.GetList("Key1 = 'ORDER'", 0, 0, False)
            For j = 0 To OrderNumberDs.Tables(0).Rows.Count - 1
                strOrderContents = ""
                Console.BackgroundColor = ConsoleColor.Red
                Console.SetCursorPosition(1, iRow + 1)
                ' Shows progress on one console row, rewritten for each order. Example: order 3 of
                ' 8 gives 3 / 8 * 100 = 37.50 %.
                Console.Write("Export comfirm PO ... ... " & (((j + 1) / OrderNumberDs.Tables(0).Rows.Count) * 100).ToString("#,##0.00") & " %", False)
                Console.BackgroundColor = ConsoleColor.Black

                ' An order already listed with Key2 equal to its number is skipped.
                arrayOrderLine = ud39EntryListDs.Tables(0).Select("Key2 = '" & OrderNumberDs.Tables(0).Rows(j).Item("OrderNum") & "'")
                If arrayOrderLine.Length <= 0 Then

                    ' One file per order, overwritten if it already exists; it is written and
                    ' closed before the upload.
                    Dim outFile As System.IO.StreamWriter = New System.IO.StreamWriter((System.Environment.CurrentDirectory & "\" & strLogFolder & "\Ordrsp_" & OrderNumberDs.Tables(0).Rows(j).Item("OrderNum") & ".txt"), False)

                    OrderEntryDs.Clear()
                    OrderEntryDs = OrderEntry.GetByID(OrderNumberDs.Tables(0).Rows(j).Item("OrderNum"))

                    ' The raw message saved by the import; the reference, party and currency
                    ' segments below are cut from it.
                    Dim strORDERCHARACTER As String = OrderEntryDs.Tables("OrderHed").Rows(0).Item("Character01")
                    strOrderContents = strOrderContents & "'BGM+231+" & OrderNumberDs.Tables(0).Rows(j).Item("OrderNum") & "++"
                    strOrderContents = strOrderContents & "'DTM+137:" & Now.ToString("yyyyMMdd") & ":102"

                    ' RFF+CR is copied with ':' and '+' removed, while the NAD values below are
                    ' copied unchanged up to the apostrophe.
                    Dim iStartPosition As Integer = strORDERCHARACTER.IndexOf("'RFF+CR:") + 8
                    Dim strOrderSubContent As String = strORDERCHARACTER.Substring(iStartPosition, strORDERCHARACTER.Length - iStartPosition)
                    Dim iEndPosition As Integer = strOrderSubContent.IndexOf("'")
                    Dim strOthers As String
                    If iEndPosition > 0 Then
                        strOthers = strOrderSubContent.Substring(0, iEndPosition).Replace(":", "").Replace("+", "")
                    Else
                        strOthers = ""
                    End If
                    strOrderContents = strOrderContents & "'RFF+CR:" & strOthers

                    strOrderContents = strOrderContents & "'RFF+CO:" & OrderNumberDs.Tables(0).Rows(j).Item("PONum")


                    ' The four party segments are copied in the fixed order BY, IV, SE, DP, each
                    ' found by its 8-character prefix.
                    For k = 1 To 4
                        Select Case k
                            Case 1
                                iStartPosition = strORDERCHARACTER.IndexOf("'NAD+BY+") + 8
                            Case 2
                                iStartPosition = strORDERCHARACTER.IndexOf("'NAD+IV+") + 8
                            Case 3
                                iStartPosition = strORDERCHARACTER.IndexOf("'NAD+SE+") + 8
                            Case 4
                                iStartPosition = strORDERCHARACTER.IndexOf("'NAD+DP+") + 8
                        End Select


                        strOrderSubContent = strORDERCHARACTER.Substring(iStartPosition, strORDERCHARACTER.Length - iStartPosition)
                        iEndPosition = strOrderSubContent.IndexOf("'")
                        If iEndPosition > 0 Then
                            strOthers = strOrderSubContent.Substring(0, iEndPosition)
                        Else
                            strOthers = ""
                        End If
                        Select Case k
                            Case 1
                                strOrderContents = strOrderContents & "'NAD+BY+" & strOthers
                            Case 2
                                strOrderContents = strOrderContents & "'NAD+IV+" & strOthers
                            Case 3
                                strOrderContents = strOrderContents & "'NAD+SE+" & strOthers
                            Case 4
                                strOrderContents = strOrderContents & "'NAD+DP+" & strOthers
                        End Select
                    Next

                    iStartPosition = strORDERCHARACTER.IndexOf("'CUX+5:") + 7
                    strOrderSubContent = strORDERCHARACTER.Substring(iStartPosition, strORDERCHARACTER.Length - iStartPosition)
                    iEndPosition = strOrderSubContent.IndexOf("'")
                    If iEndPosition > 0 Then
                        strOthers = strOrderSubContent.Substring(0, iEndPosition).Replace(":", "").Replace("+", "")
                    Else
                        strOthers = ""
                    End If
                    strOrderContents = strOrderContents & "'CUX+5:" & strOthers

                    ' UNS+D separates the header segments from the line segments.
                    strOrderContents = strOrderContents & "'UNS+D"

                    ' Only lines the import marked, with CheckBox01 set and a non-zero Number01,
                    ' are written. LIN carries the order's own OrderLine, while RFF+LI returns the
                    ' EDI line number kept in Number01.
                    For l = 0 To OrderEntryDs.Tables("OrderDtl").Rows.Count - 1
                        If OrderEntryDs.Tables("OrderDtl").Rows(l).Item("CheckBox01") = True Then
                            If Not OrderEntryDs.Tables("OrderDtl").Rows(l).Item("Number01") = 0 Then
                                strOrderContents = strOrderContents & "'LIN+" & OrderEntryDs.Tables("OrderDtl").Rows(l).Item("OrderLine") & "++" & OrderEntryDs.Tables("OrderDtl").Rows(l).Item("XPartNum") & ":" & OrderEntryDs.Tables("OrderDtl").Rows(l).Item("ShortChar01")
                                strOrderContents = strOrderContents & "'IMD+F+8+-::92:" & OrderEntryDs.Tables("OrderDtl").Rows(l).Item("Character01")
                                strOrderContents = strOrderContents & "'QTY+113:" & OrderEntryDs.Tables("OrderDtl").Rows(l).Item("SellingQuantity") & ":" & OrderEntryDs.Tables("OrderDtl").Rows(l).Item("ShortChar02")
                                strOrderContents = strOrderContents & "'PRI+AAA:" & OrderEntryDs.Tables("OrderDtl").Rows(l).Item("DocUnitPrice") & ":" & OrderEntryDs.Tables("OrderDtl").Rows(l).Item("ShortChar03")
                                strOrderContents = strOrderContents & "'DTM+69:" & CType(OrderEntryDs.Tables("OrderDtl").Rows(l).Item("RequestDate"), DateTime).ToString("yyyyMMdd") & ":102"
                                strOrderContents = strOrderContents & "'RFF+LI:" & CType(OrderEntryDs.Tables("OrderDtl").Rows(l).Item("Number01"), Integer).ToString
                            End If
                        End If
                    Next

                    ' The segment count for UNT is the number of apostrophes in the body, one per
                    ' body segment, plus three for UNH, UNS+S and UNT. Example: a body of 14
                    ' segments gives UNT+17.
                    Dim iSectionNumber As Integer = 0
                    Dim jj As Integer = 0
                    For jj = 0 To strOrderContents.Length - 1
                        If strOrderContents(jj) = "'" Then
                            iSectionNumber = iSectionNumber + 1
                        End If
                    Next
                    iSectionNumber = iSectionNumber + 3

                    ' The fixed interchange header and the UNH message header go in front of the
                    ' body; the body's leading apostrophe ends the UNH segment.
                    strOrderContents = "UNA:+.? 'UNB+UNOZ:1+HITECHINDASIA:30+6430046780002:30+120314:1326+12345667890++ORDRSP001+++UN'" & _
                                    "UNH+1+ORDRSP:1:911:UN:++:" & strOrderContents

                    ' The trailer closes the message and the interchange. The UNT reference 1
                    ' matches UNH+1, and UNZ repeats the interchange reference from the UNB
                    ' string.
                    strOrderContents = strOrderContents & "'UNS+S'UNT+" & iSectionNumber & "+1'UNZ+1+12345667890'"

                    outFile.Write(strOrderContents)
                    outFile.Close()
                    outFile.Dispose()

                    ' If the outbound folder cannot be entered, it is created and entered again.
                    ' The upload happens only if both succeed; otherwise the order is not marked
                    ' as sent, so the next run tries again.
                    If ftpWeltaZo.GotoDirectory(strHIT_FTPFolder, True) = False Then
                        If ftpWeltaZo.MakeDir(strHIT_FTPFolder) = True Then
                            If ftpWeltaZo.GotoDirectory(strHIT_FTPFolder, True) = True Then
                                ftpWeltaZo.Upload(System.Environment.CurrentDirectory & "\" & strLogFolder & "\Ordrsp_" & OrderNumberDs.Tables(0).Rows(j).Item("OrderNum") & ".txt")
                            Else
                                GoTo NextLoop
                            End If
                        Else
                            GoTo NextLoop
                        End If

                    Else
                        ftpWeltaZo.Upload(System.Environment.CurrentDirectory & "\" & strLogFolder & "\Ordrsp_" & OrderNumberDs.Tables(0).Rows(j).Item("OrderNum") & ".txt")
                    End If

                    ' The sent record stores the type word ORDER, the order number and the send
                    ' time as text.
                    ud39EntryDs.Clear()
                    ud39Entry.GetaNewUD39(ud39EntryDs)
                    ud39EntryDs.Tables("UD39").Rows(0).BeginEdit()
                    ud39EntryDs.Tables("UD39").Rows(0)("Key1") = "ORDER"
                    ud39EntryDs.Tables("UD39").Rows(0)("Key2") = OrderNumberDs.Tables(0).Rows(j).Item("OrderNum")
                    ud39EntryDs.Tables("UD39").Rows(0)("ShortChar01") = Now.ToString
                    ud39EntryDs.Tables("UD39").Rows(0).EndEdit()
                    ud39Entry.Update(ud39EntryDs)


                End If

NextLoop:
            Next
            ' Ends the progress row so the next WriteLine starts on a new line.
            Write("", False)
            strMessage = "Logout FTP Server ... "
            WriteLine(strMessage)

            Console.BackgroundColor = ConsoleColor.Red
            Console.SetCursorPosition(strMessage.Length + 20, iRow + 1)
            Write("OK", False)
            Console.BackgroundColor = ConsoleColor.Black
        Else
            WriteLine("Can' t connect to WeltaZo FTP Server.")
        End If

    End Sub

    ''' <summary>
    ''' Exports a delivery note for each shipment of the customer that is ready to invoice, has
    ''' CheckBox01 set and has no SHIP record in UD39. A note holds one header block for each run of
    ''' shipment lines from the same order, built partly from that order's raw message, followed by
    ''' the lines. It is written to Desadv_&lt;pack&gt;.des, uploaded and recorded.
    ''' </summary>
    Public Sub ProcessCustShip()
        Dim strMessage As String
        strMessage = "Connecting to WeltaZo FTP Server ... "
        WriteLine(strMessage)

        If ConnectionFTPServer("WELTAZO", strHIT_FTPServer, strHIT_UserID, strHIT_UserPassword, strHIT_FTPFolder) = True Then
            Console.BackgroundColor = ConsoleColor.Red
            Console.SetCursorPosition(strMessage.Length + 20, iRow + 1)
            Write("OK", False)
            Console.BackgroundColor = ConsoleColor.Black
            iRow = iRow + 1

            Dim CustShipEntry As New Epicor.Mfg.BO.CustShip(newSession.ConnectionPool)
            Dim CustShipEntryDs As New Epicor.Mfg.BO.CustShipDataSet
            Dim CustShipNumberDs As New Epicor.Mfg.BO.ShipHeadListDataSet
            Dim OrderEntry As New Epicor.Mfg.BO.SalesOrder(newSession.ConnectionPool)
            Dim OrderEntryDs As New Epicor.Mfg.BO.SalesOrderDataSet()
            Dim OrderNumberDs As New Epicor.Mfg.BO.OrderHedListDataSet()
            Dim ud39Entry As New Epicor.Mfg.BO.UD39(newSession.ConnectionPool)
            Dim ud39EntryDs As New Epicor.Mfg.BO.UD39DataSet()
            Dim ud39EntryListDs As New Epicor.Mfg.BO.UD39ListDataSet()

            Dim j As Integer = 0
            Dim k As Integer = 0
            Dim i As Integer = 0
            Dim ordernum As Integer = 0
            Dim iStartPosition As Integer
            Dim iEndPosition As Integer
            Dim strshipContent As String = ""
            Dim bOrdersEror As Boolean = False
            Dim strORDERCHARACTER As String
            Dim strOrderSubContent As String
            Dim strOthers As String
            Dim arrayOrderLine() As DataRow
            Dim strOUR_PART As String = ""
            Dim LINENO As Integer = 0
            Dim strVENDER_PART As String = ""
            Dim strORDER_QTY As String = ""
            Dim strORDER_UNIT As String = ""
            Dim strDESCRIPTION As String = ""

            bOrdersEror = False

            CustShipNumberDs = CustShipEntry.GetList("CustNum = " & intSoltelio_CustNum & " And ReadyToInvoice = True And CheckBox01 = True", 0, 0, False)
            ud39EntryListDs = ud39Entry.GetList("Key1 = 'SHIP'", 0, 0, False)

            For i = 0 To CustShipNumberDs.Tables(0).Rows.Count - 1
                strshipContent = ""
                bOrdersEror = False
                Console.BackgroundColor = ConsoleColor.Red
                Console.SetCursorPosition(1, iRow + 1)
                Console.Write("Export Delivery Note ... ... " & (((i + 1) / CustShipNumberDs.Tables(0).Rows.Count) * 100).ToString("#,##0.00") & " %", False)
                Console.BackgroundColor = ConsoleColor.Black
                arrayOrderLine = ud39EntryListDs.Tables(0).Select("Key2 = '" & CustShipNumberDs.Tables(0).Rows(i).Item("PackNum") & "'")
                If arrayOrderLine.Length <= 0 Then
                    Dim outFile As System.IO.StreamWriter = New System.IO.StreamWriter((System.Environment.CurrentDirectory & "\" & strLogFolder & "\Desadv_" & CustShipNumberDs.Tables(0).Rows(i).Item("PackNum") & ".des"), False)

                    CustShipEntryDs.Clear()
                    CustShipEntryDs = CustShipEntry.GetByID(CustShipNumberDs.Tables(0).Rows(i).Item("PackNum"))
                    ordernum = 0
                    ' A header block is written whenever a shipment line's order differs from the
                    ' previous line's. Lines grouped by order share one block, while a pack whose
                    ' lines alternate between orders gets a block at each change.
                    For j = 0 To CustShipEntryDs.Tables("ShipDtl").Rows.Count - 1
                        If ordernum <> CustShipEntryDs.Tables("ShipDtl").Rows(j).Item("OrderNum") Then
                            ordernum = CustShipEntryDs.Tables("ShipDtl").Rows(j).Item("OrderNum")
                            strshipContent = strshipContent & "'BGM+351+" & CustShipEntryDs.Tables("ShipHead").Rows(0).Item("PackNum") & "++"
                            strshipContent = strshipContent & "'DTM+137:" & Now.ToString("yyyyMMdd") & ":102"
                            ' The ship date is used for both DTM+11 and DTM+132, while DTM+137
                            ' carries the run date.
                            strshipContent = strshipContent & "'DTM+11:" & CDate(CustShipEntryDs.Tables("ShipHead").Rows(0).Item("ShipDate")).ToString("yyyyMMdd") & ":102"
                            strshipContent = strshipContent & "'DTM+132:" & CDate(CustShipEntryDs.Tables("ShipHead").Rows(0).Item("ShipDate")).ToString("yyyyMMdd") & ":102"


                            OrderEntryDs.Clear()
                            OrderEntryDs = OrderEntry.GetByID(CustShipEntryDs.Tables("ShipDtl").Rows(j).Item("OrderNum"))

                            ' An order with neither a source file name nor raw message text has
                            ' nothing to copy from. The shipment is then dropped for this run with
                            ' no upload and no record, so it is examined again on the next run.
                            If OrderEntryDs.Tables("OrderHed").Rows(0).Item("ShortChar01") = "" AndAlso OrderEntryDs.Tables("OrderHed").Rows(0).Item("Character01") = "" Then
                                bOrdersEror = True
                                Exit For
                            End If


                            strORDERCHARACTER = OrderEntryDs.Tables("OrderHed").Rows(0).Item("Character01")


                            iStartPosition = strORDERCHARACTER.IndexOf("'RFF+CR:") + 8
                            strOrderSubContent = strORDERCHARACTER.Substring(iStartPosition, strORDERCHARACTER.Length - iStartPosition)
                            iEndPosition = strOrderSubContent.IndexOf("'")
                            If iEndPosition > 0 Then
                                strOthers = strOrderSubContent.Substring(0, iEndPosition).Replace(":", "").Replace("+", "")
                            Else
                                strOthers = ""
                            End If
                            strshipContent = strshipContent & "'RFF+CR:" & strOthers

                            ' RFF+CO carries the PO number, RFF+VN the order number and RFF+AEL
                            ' the pack number.
                            strshipContent = strshipContent & "'RFF+CO:" & OrderEntryDs.Tables("OrderHed").Rows(0).Item("PONum")
                            strshipContent = strshipContent & "'RFF+VN:" & OrderEntryDs.Tables("OrderHed").Rows(0).Item("OrderNum")
                            strshipContent = strshipContent & "'RFF+AEL:" & CustShipEntryDs.Tables("ShipHead").Rows(0).Item("PackNum")

                            For k = 1 To 4
                                Select Case k
                                    Case 1
                                        iStartPosition = strORDERCHARACTER.IndexOf("'NAD+BY+") + 8
                                    Case 2
                                        iStartPosition = strORDERCHARACTER.IndexOf("'NAD+IV+") + 8
                                    Case 3
                                        iStartPosition = strORDERCHARACTER.IndexOf("'NAD+SE+") + 8
                                    Case 4
                                        iStartPosition = strORDERCHARACTER.IndexOf("'NAD+DP+") + 8
                                End Select

                                strOrderSubContent = strORDERCHARACTER.Substring(iStartPosition, strORDERCHARACTER.Length - iStartPosition)
                                iEndPosition = strOrderSubContent.IndexOf("'")
                                If iEndPosition > 0 Then
                                    strOthers = strOrderSubContent.Substring(0, iEndPosition)
                                Else
                                    strOthers = ""
                                End If
                                Select Case k
                                    Case 1
                                        strshipContent = strshipContent & "'NAD+BY+" & strOthers
                                    Case 2
                                        strshipContent = strshipContent & "'NAD+IV+" & strOthers
                                    Case 3
                                        strshipContent = strshipContent & "'NAD+SE+" & strOthers
                                    Case 4
                                        strshipContent = strshipContent & "'NAD+DP+" & strOthers
                                End Select
                            Next

                            ' TOD and TDT are copied unchanged from after "'TOD+6+" and
                            ' "'TDT+20+", so the original segment text is reproduced. Example: a
                            ' saved "'TOD+6++X'" copies "+X" and is written back as "'TOD+6++X".
                            iStartPosition = strORDERCHARACTER.IndexOf("'TOD+6+") + 7
                            strOrderSubContent = strORDERCHARACTER.Substring(iStartPosition, strORDERCHARACTER.Length - iStartPosition)
                            iEndPosition = strOrderSubContent.IndexOf("'")
                            If iEndPosition > 0 Then
                                strOthers = strOrderSubContent.Substring(0, iEndPosition)
                            Else
                                strOthers = ""
                            End If
                            strshipContent = strshipContent & "'TOD+6+" & strOthers

                            iStartPosition = strORDERCHARACTER.IndexOf("'TDT+20+") + 8
                            strOrderSubContent = strORDERCHARACTER.Substring(iStartPosition, strORDERCHARACTER.Length - iStartPosition)
                            iEndPosition = strOrderSubContent.IndexOf("'")
                            If iEndPosition > 0 Then
                                strOthers = strOrderSubContent.Substring(0, iEndPosition)
                            Else
                                strOthers = ""
                            End If
                            strshipContent = strshipContent & "'TDT+20+" & strOthers

                            ' These four segments are written with fixed text in every header
                            ' block.
                            strshipContent = strshipContent & "'LOC+8+:::Soltelio Stock"
                            strshipContent = strshipContent & "'CPS+1++1"
                            strshipContent = strshipContent & "'PAC+2++PC:::Parcel"
                            strshipContent = strshipContent & "'PCI++223344-1:223344-2"
                        End If

                        ' Reset for each shipment line, so a line without a matching order line
                        ' produces blanks and line number 0.
                        strVENDER_PART = ""
                        LINENO = 0
                        strORDER_QTY = ""
                        strORDER_UNIT = ""
                        strDESCRIPTION = ""
                        strOUR_PART = ""
                        ' The order line matched by OrderLine supplies the EDI line number and the
                        ' unit and description fields the import stored on it.
                        For k = 0 To OrderEntryDs.Tables("OrderDtl").Rows.Count - 1
                            If OrderEntryDs.Tables("OrderDtl").Rows(k).Item("OrderLine") = CustShipEntryDs.Tables("ShipDtl").Rows(j).Item("OrderLine") Then
                                LINENO = OrderEntryDs.Tables("OrderDtl").Rows(k).Item("Number01")
                                strVENDER_PART = OrderEntryDs.Tables("OrderDtl").Rows(k).Item("ShortChar01")
                                strORDER_QTY = OrderEntryDs.Tables("OrderDtl").Rows(k).Item("ShortChar02")
                                strORDER_UNIT = OrderEntryDs.Tables("OrderDtl").Rows(k).Item("ShortChar03")
                                strDESCRIPTION = OrderEntryDs.Tables("OrderDtl").Rows(k).Item("Character01")
                            End If
                        Next

                        ' LIN carries the pack line, the customer part and the text stored in the
                        ' order line's ShortChar01.
                        strshipContent = strshipContent & "'LIN+" & CustShipEntryDs.Tables("ShipDtl").Rows(j).Item("PackLine") & "++" & CustShipEntryDs.Tables("ShipDtl").Rows(j).Item("XPartNum") & ":" & strVENDER_PART
                        strshipContent = strshipContent & "'IMD+F+8+-::92:" & strDESCRIPTION
                        ' '+' binds tighter than '&', so the inventory and job quantities are
                        ' added before being appended. Example: 5 and 3 with unit "PCE" give
                        ' "'QTY+21:8:PCE", and QTY+12 repeats the same value.
                        strshipContent = strshipContent & "'QTY+21:" & CustShipEntryDs.Tables("ShipDtl").Rows(j).Item("OurInventoryShipQty") + CustShipEntryDs.Tables("ShipDtl").Rows(j).Item("OurJobShipQty") & ":" & strORDER_QTY
                        strshipContent = strshipContent & "'QTY+12:" & CustShipEntryDs.Tables("ShipDtl").Rows(j).Item("OurInventoryShipQty") + CustShipEntryDs.Tables("ShipDtl").Rows(j).Item("OurJobShipQty") & ":" & strORDER_QTY

                        strshipContent = strshipContent & "'RFF+LI:" & LINENO
                    Next

                    ' A flagged shipment closes its still-empty file and skips both upload and
                    ' record.
                    If bOrdersEror = True Then
                        outFile.Close()
                        GoTo NextLoop
                    End If

                    Dim iSectionNumber As Integer = 0

                    For j = 0 To strshipContent.Length - 1
                        If strshipContent(j) = "'" Then
                            iSectionNumber = iSectionNumber + 1
                        End If
                    Next
                    ' Same count as in the confirmation: apostrophes in the body plus three for
                    ' UNH, UNS+S and UNT.
                    iSectionNumber = iSectionNumber + 3

                    strshipContent = "UNA:+.? 'UNB+UNOZ:1+HITECHINDASIA:30+6430046780002:30+120314:1326+12345667890++DESADV001+++UN'" & _
                                    "UNH+1+DESADV:D:00A:UN:++:" & strshipContent


                    strshipContent = strshipContent & "'UNS+S'UNT+" & iSectionNumber & "+1'UNZ+1+12345667890'"

                    outFile.Write(strshipContent)
                    outFile.Close()
                    outFile.Dispose()

                    If ftpWeltaZo.GotoDirectory(strHIT_FTPFolder, True) = False Then
                        If ftpWeltaZo.MakeDir(strHIT_FTPFolder) = True Then
                            If ftpWeltaZo.GotoDirectory(strHIT_FTPFolder, True) = True Then
                                ftpWeltaZo.Upload(System.Environment.CurrentDirectory & "\" & strLogFolder & "\Desadv_" & CustShipNumberDs.Tables(0).Rows(i).Item("PackNum") & ".des")
                            Else
                                GoTo NextLoop
                            End If
                        Else
                            GoTo NextLoop
                        End If

                    Else
                        ftpWeltaZo.Upload(System.Environment.CurrentDirectory & "\" & strLogFolder & "\Desadv_" & CustShipNumberDs.Tables(0).Rows(i).Item("PackNum") & ".des")
                    End If

                    ' Recorded as SHIP, with the pack number as Key2.
                    ud39EntryDs.Clear()
                    ud39Entry.GetaNewUD39(ud39EntryDs)
                    ud39EntryDs.Tables("UD39").Rows(0).BeginEdit()
                    ud39EntryDs.Tables("UD39").Rows(0)("Key1") = "SHIP"
                    ud39EntryDs.Tables("UD39").Rows(0)("Key2") = CustShipNumberDs.Tables(0).Rows(i).Item("PackNum")
                    ud39EntryDs.Tables("UD39").Rows(0)("ShortChar01") = Now.ToString
                    ud39EntryDs.Tables("UD39").Rows(0).EndEdit()
                    ud39Entry.Update(ud39EntryDs)

                End If

NextLoop:
            Next
            Write("", False)
            strMessage = "Logout FTP Server ... "
            WriteLine(strMessage)

            Console.BackgroundColor = ConsoleColor.Red
            Console.SetCursorPosition(strMessage.Length + 20, iRow + 1)
            Write("OK", False)
            Console.BackgroundColor = ConsoleColor.Black
        Else
            WriteLine("Can' t connect to WeltaZo FTP Server.")
        End If
    End Sub

    ''' <summary>
    ''' Exports an invoice message for each posted invoice of the customer with CheckBox01 set and
    ''' no INVOICE record in UD39. Invoice lines without an order are left out. Each run of lines
    ''' from one order gets a header block built from the invoice and the order's raw message, then
    ''' the lines with their tax, then a summary with that order's totals. The file
    ''' Invoic_&lt;invoice&gt;.las is uploaded and recorded.
    ''' </summary>
    Public Sub ProcessARInvoice()
        Dim strMessage As String
        strMessage = "Connecting to WeltaZo FTP Server ... "
        WriteLine(strMessage)

        If ConnectionFTPServer("WELTAZO", strHIT_FTPServer, strHIT_UserID, strHIT_UserPassword, strHIT_FTPFolder) = True Then
            Console.BackgroundColor = ConsoleColor.Red
            Console.SetCursorPosition(strMessage.Length + 20, iRow + 1)
            Write("OK", False)
            Console.BackgroundColor = ConsoleColor.Black
            iRow = iRow + 1

            Dim InvoiceEntry As New Epicor.Mfg.BO.ARInvoice(newSession.ConnectionPool)
            Dim InvoiceEntrysDs As New Epicor.Mfg.BO.ARInvoiceDataSet
            Dim InvoiceNumberDs As New Epicor.Mfg.BO.InvcHeadListDataSet
            Dim OrderEntry As New Epicor.Mfg.BO.SalesOrder(newSession.ConnectionPool)
            Dim OrderEntryDs As New Epicor.Mfg.BO.SalesOrderDataSet()
            Dim OrderNumberDs As New Epicor.Mfg.BO.OrderHedListDataSet()
            Dim ud39Entry As New Epicor.Mfg.BO.UD39(newSession.ConnectionPool)
            Dim ud39EntryDs As New Epicor.Mfg.BO.UD39DataSet()
            Dim ud39EntryListDs As New Epicor.Mfg.BO.UD39ListDataSet()

            Dim j As Integer = 0
            Dim k As Integer = 0
            Dim l As Integer = 0
            Dim i As Integer = 0
            Dim ordernum As Integer = 0
            Dim iStartPosition As Integer
            Dim iEndPosition As Integer
            Dim strInvoiceContent As String = ""
            Dim bOrdersEror As Boolean = False
            Dim strORDERCHARACTER As String
            Dim strOrderSubContent As String
            Dim strOthers As String
            Dim arrayOrderLine() As DataRow
            Dim strOUR_PART As String = ""
            Dim LINENO As Integer = 0
            Dim strVENDER_PART As String = ""
            Dim strORDER_QTY As String = ""
            Dim strORDER_UNIT As String = ""
            Dim strDESCRIPTION As String = ""
            ' Running totals of the current order block: the line amounts and the line tax. Both
            ' are Double and are reset whenever a new order starts.
            Dim intOrderTotal, doubleVATTotal As Double
            Dim bLineEnd As Boolean
            Dim taxPercent, taxAmt As Double

            bOrdersEror = False

            InvoiceNumberDs = InvoiceEntry.GetList("CustNum = " & intSoltelio_CustNum & " And Posted = True And CheckBox01 = True", 0, 0, False)
            ud39EntryListDs = ud39Entry.GetList("Key1 = 'INVOICE'", 0, 0, False)

            For i = 0 To InvoiceNumberDs.Tables(0).Rows.Count - 1
                strInvoiceContent = ""
                bOrdersEror = False
                Console.BackgroundColor = ConsoleColor.Red
                Console.SetCursorPosition(1, iRow + 1)
                Console.Write("Export Invoice ... ... " & (((i + 1) / InvoiceNumberDs.Tables(0).Rows.Count) * 100).ToString("#,##0.00") & " %", False)
                Console.BackgroundColor = ConsoleColor.Black
                arrayOrderLine = ud39EntryListDs.Tables(0).Select("Key2 = '" & InvoiceNumberDs.Tables(0).Rows(i).Item("InvoiceNum") & "'")
                If arrayOrderLine.Length <= 0 Then
                    Dim outFile As System.IO.StreamWriter = New System.IO.StreamWriter((System.Environment.CurrentDirectory & "\" & strLogFolder & "\Invoic_" & InvoiceNumberDs.Tables(0).Rows(i).Item("InvoiceNum") & ".las"), False)

                    InvoiceEntrysDs.Clear()
                    InvoiceEntrysDs = InvoiceEntry.GetByID(InvoiceNumberDs.Tables(0).Rows(i).Item("InvoiceNum"))
                    ordernum = 0
                    intOrderTotal = 0
                    doubleVATTotal = 0
                    For j = 0 To InvoiceEntrysDs.Tables("InvcDtl").Rows.Count - 1
                        ' Lines with order number 0 add nothing to the message.
                        If Not InvoiceEntrysDs.Tables("InvcDtl").Rows(j).Item("OrderNum") = 0 Then
                            If Not ordernum = InvoiceEntrysDs.Tables("InvcDtl").Rows(j).Item("OrderNum") Then
                                ordernum = InvoiceEntrysDs.Tables("InvcDtl").Rows(j).Item("OrderNum")
                                intOrderTotal = 0
                                doubleVATTotal = 0
                                ' Credit memos are sent with BGM+381 and other invoices with
                                ' BGM+380, both carrying the invoice number.
                                If CType(InvoiceEntrysDs.Tables("InvcHead").Rows(0).Item("CreditMemo"), Boolean) = True Then
                                    strInvoiceContent = strInvoiceContent & "'BGM+381+" & InvoiceEntrysDs.Tables("InvcHead").Rows(0).Item("InvoiceNum") & "++"
                                Else
                                    strInvoiceContent = strInvoiceContent & "'BGM+380+" & InvoiceEntrysDs.Tables("InvcHead").Rows(0).Item("InvoiceNum") & "++"
                                End If
                                strInvoiceContent = strInvoiceContent & "'DTM+3:" & CDate(InvoiceEntrysDs.Tables("InvcHead").Rows(0).Item("InvoiceDate")).ToString("yyyyMMdd") & ":102"

                                OrderEntryDs.Clear()
                                OrderEntryDs = OrderEntry.GetByID(InvoiceEntrysDs.Tables("InvcDtl").Rows(j).Item("OrderNum"))

                                ' As with delivery notes, an order without a source file name or
                                ' raw text ends this invoice for the run, with no upload and no
                                ' record.
                                If OrderEntryDs.Tables("OrderHed").Rows(0).Item("ShortChar01") = "" AndAlso OrderEntryDs.Tables("OrderHed").Rows(0).Item("Character01") = "" Then
                                    bOrdersEror = True
                                    Exit For
                                End If


                                strORDERCHARACTER = OrderEntryDs.Tables("OrderHed").Rows(0).Item("Character01")


                                iStartPosition = strORDERCHARACTER.IndexOf("'RFF+CR:") + 8
                                strOrderSubContent = strORDERCHARACTER.Substring(iStartPosition, strORDERCHARACTER.Length - iStartPosition)
                                iEndPosition = strOrderSubContent.IndexOf("'")
                                If iEndPosition > 0 Then
                                    strOthers = strOrderSubContent.Substring(0, iEndPosition).Replace(":", "").Replace("+", "")
                                Else
                                    strOthers = ""
                                End If
                                strInvoiceContent = strInvoiceContent & "'RFF+CR:" & strOthers

                                strInvoiceContent = strInvoiceContent & "'RFF+CO:" & OrderEntryDs.Tables("OrderHed").Rows(0).Item("PONum")

                                For k = 1 To 4
                                    Select Case k
                                        Case 1
                                            iStartPosition = strORDERCHARACTER.IndexOf("'NAD+BY+") + 8
                                        Case 2
                                            iStartPosition = strORDERCHARACTER.IndexOf("'NAD+IV+") + 8
                                        Case 3
                                            iStartPosition = strORDERCHARACTER.IndexOf("'NAD+SE+") + 8
                                        Case 4
                                            iStartPosition = strORDERCHARACTER.IndexOf("'NAD+DP+") + 8
                                    End Select

                                    strOrderSubContent = strORDERCHARACTER.Substring(iStartPosition, strORDERCHARACTER.Length - iStartPosition)
                                    iEndPosition = strOrderSubContent.IndexOf("'")
                                    If iEndPosition > 0 Then
                                        strOthers = strOrderSubContent.Substring(0, iEndPosition)
                                    Else
                                        strOthers = ""
                                    End If
                                    Select Case k
                                        Case 1
                                            strInvoiceContent = strInvoiceContent & "'NAD+BY+" & strOthers
                                        Case 2
                                            strInvoiceContent = strInvoiceContent & "'NAD+IV+" & strOthers
                                        Case 3
                                            strInvoiceContent = strInvoiceContent & "'NAD+SE+" & strOthers
                                        Case 4
                                            strInvoiceContent = strInvoiceContent & "'NAD+DP+" & strOthers
                                    End Select
                                Next

                                ' Unlike the confirmation, CUX is copied here without removing ':'
                                ' or '+'.
                                iStartPosition = strORDERCHARACTER.IndexOf("'CUX+5:") + 7
                                strOrderSubContent = strORDERCHARACTER.Substring(iStartPosition, strORDERCHARACTER.Length - iStartPosition)
                                iEndPosition = strOrderSubContent.IndexOf("'")
                                If iEndPosition > 0 Then
                                    strOthers = strOrderSubContent.Substring(0, iEndPosition)
                                Else
                                    strOthers = ""
                                End If
                                strInvoiceContent = strInvoiceContent & "'CUX+5:" & strOthers

                                ' PAT+1 is written without terms detail and is followed by the
                                ' invoice due date as DTM+13.
                                strInvoiceContent = strInvoiceContent & "'PAT+1"
                                strInvoiceContent = strInvoiceContent & "'DTM+13:" & CDate(InvoiceEntrysDs.Tables("InvcHead").Rows(0).Item("DueDate")).ToString("yyyyMMdd") & ":102"


                                strInvoiceContent = strInvoiceContent & "'UNS+D"

                            End If


                            strVENDER_PART = ""
                            LINENO = 0
                            strORDER_QTY = ""
                            strORDER_UNIT = ""
                            strDESCRIPTION = ""
                            strOUR_PART = ""
                            For k = 0 To OrderEntryDs.Tables("OrderDtl").Rows.Count - 1
                                If OrderEntryDs.Tables("OrderDtl").Rows(k).Item("OrderLine") = InvoiceEntrysDs.Tables("InvcDtl").Rows(j).Item("OrderLine") Then
                                    LINENO = OrderEntryDs.Tables("OrderDtl").Rows(k).Item("Number01")
                                    strVENDER_PART = OrderEntryDs.Tables("OrderDtl").Rows(k).Item("ShortChar01")
                                    strORDER_QTY = OrderEntryDs.Tables("OrderDtl").Rows(k).Item("ShortChar02")
                                    strORDER_UNIT = OrderEntryDs.Tables("OrderDtl").Rows(k).Item("ShortChar03")
                                    strDESCRIPTION = OrderEntryDs.Tables("OrderDtl").Rows(k).Item("Character01")
                                End If
                            Next

                            strInvoiceContent = strInvoiceContent & "'LIN+" & InvoiceEntrysDs.Tables("InvcDtl").Rows(j).Item("InvoiceLine") & "++" & InvoiceEntrysDs.Tables("InvcDtl").Rows(j).Item("XPartNum") & ":" & strVENDER_PART
                            strInvoiceContent = strInvoiceContent & "'IMD+F+8+-::92:" & strDESCRIPTION
                            strInvoiceContent = strInvoiceContent & "'QTY+47:" & InvoiceEntrysDs.Tables("InvcDtl").Rows(j).Item("OurShipQty") & ":" & strORDER_QTY
                            ' The line amount is quantity times document unit price. Example: 4 at
                            ' 2.5 gives "'MOA+79:10".
                            strInvoiceContent = strInvoiceContent & "'MOA+79:" & InvoiceEntrysDs.Tables("InvcDtl").Rows(j).Item("OurShipQty") * InvoiceEntrysDs.Tables("InvcDtl").Rows(j).Item("DocUnitPrice")
                            strInvoiceContent = strInvoiceContent & "'PRI+INV:" & InvoiceEntrysDs.Tables("InvcDtl").Rows(j).Item("DocUnitPrice") & ":" & strORDER_UNIT
                            strInvoiceContent = strInvoiceContent & "'RFF+LI:" & LINENO

                            ' The line's tax comes from the first InvcTax row with the same
                            ' InvoiceLine. Without such a row, percent and amount stay 0.
                            taxPercent = 0 : taxAmt = 0
                            For l = 0 To InvoiceEntrysDs.Tables("InvcTax").Rows.Count - 1
                                If InvoiceEntrysDs.Tables("InvcTax").Rows(l).Item("InvoiceLine") = InvoiceEntrysDs.Tables("InvcDtl").Rows(j).Item("InvoiceLine") Then
                                    taxPercent = InvoiceEntrysDs.Tables("InvcTax").Rows(l).Item("Percent")
                                    taxAmt = InvoiceEntrysDs.Tables("InvcTax").Rows(l).Item("DocTaxAmt")
                                    Exit For
                                End If
                            Next
                            ' The totals keep adding up until the order block ends.
                            intOrderTotal = intOrderTotal + InvoiceEntrysDs.Tables("InvcDtl").Rows(j).Item("OurShipQty") * InvoiceEntrysDs.Tables("InvcDtl").Rows(j).Item("DocUnitPrice")
                            doubleVATTotal = doubleVATTotal + taxAmt

                            strInvoiceContent = strInvoiceContent & "'TAX+7+VAT+++:::" & taxPercent & "+O"
                            strInvoiceContent = strInvoiceContent & "'MOA+150:" & taxAmt

                            ' A block ends at the last detail row or where the next row has a
                            ' different order number, so one summary follows each run of adjacent
                            ' lines from one order.
                            bLineEnd = False
                            If j >= InvoiceEntrysDs.Tables("InvcDtl").Rows.Count - 1 Then
                                bLineEnd = True
                            Else
                                If Not InvoiceEntrysDs.Tables("InvcDtl").Rows(j + 1).Item("OrderNum") = InvoiceEntrysDs.Tables("InvcDtl").Rows(j).Item("OrderNum") Then
                                    bLineEnd = True
                                End If
                            End If

                            ' In the summary, MOA+39 is the net total and MOA+125 the net total
                            ' plus line tax. Example: two lines of 10 with 1.9 tax each give
                            ' MOA+39:20 and MOA+125:23.8. The TAX and MOA+150 segments that follow
                            ' use the first InvcTax row with InvoiceLine 0.
                            If bLineEnd Then
                                strInvoiceContent = strInvoiceContent & "'UNS+S"
                                strInvoiceContent = strInvoiceContent & "'MOA+39:" & intOrderTotal
                                strInvoiceContent = strInvoiceContent & "'MOA+125:" & intOrderTotal + doubleVATTotal
                                taxPercent = 0 : taxAmt = 0
                                For l = 0 To InvoiceEntrysDs.Tables("InvcTax").Rows.Count - 1
                                    If InvoiceEntrysDs.Tables("InvcTax").Rows(l).Item("InvoiceLine") = 0 Then
                                        taxPercent = InvoiceEntrysDs.Tables("InvcTax").Rows(l).Item("Percent")
                                        taxAmt = InvoiceEntrysDs.Tables("InvcTax").Rows(l).Item("DocTaxAmt")
                                        Exit For
                                    End If
                                Next
                                strInvoiceContent = strInvoiceContent & "'TAX+7+VAT+++:::" & taxPercent & "+O"
                                strInvoiceContent = strInvoiceContent & "'MOA+125:" & intOrderTotal + doubleVATTotal
                                strInvoiceContent = strInvoiceContent & "'MOA+150:" & taxAmt
                            End If
                        End If

                    Next

                    ' A flagged invoice closes its file and skips upload and record, so it is
                    ' examined again on the next run.
                    If bOrdersEror = True Then
                        outFile.Close()
                        GoTo NextLoop
                    End If

                    Dim iSectionNumber As Integer = 0

                    For j = 0 To strInvoiceContent.Length - 1
                        If strInvoiceContent(j) = "'" Then
                            iSectionNumber = iSectionNumber + 1
                        End If
                    Next
                    ' The body's apostrophes already count its UNS+S, so only UNH and UNT are added.
                    iSectionNumber = iSectionNumber + 2

                    strInvoiceContent = "UNA:+.? 'UNB+UNOZ:1+HITECHINDASIA:30+6430046780002:30+120314:1326+12345667890++INVOIC001+++UN'" & _
                                    "UNH+1+INVOIC:1:911:UN:++:" & strInvoiceContent

                    strInvoiceContent = strInvoiceContent & "'UNT+" & iSectionNumber & "+1'UNZ+1+12345667890'"

                    outFile.Write(strInvoiceContent)
                    outFile.Close()
                    outFile.Dispose()

                    If ftpWeltaZo.GotoDirectory(strHIT_FTPFolder, True) = False Then
                        If ftpWeltaZo.MakeDir(strHIT_FTPFolder) = True Then
                            If ftpWeltaZo.GotoDirectory(strHIT_FTPFolder, True) = True Then
                                ftpWeltaZo.Upload(System.Environment.CurrentDirectory & "\" & strLogFolder & "\Invoic_" & InvoiceNumberDs.Tables(0).Rows(i).Item("InvoiceNum") & ".las")
                            Else
                                GoTo NextLoop
                            End If
                        Else
                            GoTo NextLoop
                        End If

                    Else
                        ftpWeltaZo.Upload(System.Environment.CurrentDirectory & "\" & strLogFolder & "\Invoic_" & InvoiceNumberDs.Tables(0).Rows(i).Item("InvoiceNum") & ".las")
                    End If

                    ' Recorded as INVOICE, with the invoice number as Key2.
                    ud39EntryDs.Clear()
                    ud39Entry.GetaNewUD39(ud39EntryDs)
                    ud39EntryDs.Tables("UD39").Rows(0).BeginEdit()
                    ud39EntryDs.Tables("UD39").Rows(0)("Key1") = "INVOICE"
                    ud39EntryDs.Tables("UD39").Rows(0)("Key2") = InvoiceNumberDs.Tables(0).Rows(i).Item("InvoiceNum")
                    ud39EntryDs.Tables("UD39").Rows(0)("ShortChar01") = Now.ToString
                    ud39EntryDs.Tables("UD39").Rows(0).EndEdit()
                    ud39Entry.Update(ud39EntryDs)
                End If

NextLoop:
            Next
            Write("", False)
            strMessage = "Logout FTP Server ... "
            WriteLine(strMessage)

            Console.BackgroundColor = ConsoleColor.Red
            Console.SetCursorPosition(strMessage.Length + 20, iRow + 1)
            Write("OK", False)
            Console.BackgroundColor = ConsoleColor.Black

        Else
            WriteLine("Can' t connect to WeltaZo FTP Server.")
        End If
    End Sub

    ''' <summary>
    ''' Returns our part number for a customer part from the customer cross-reference list. It takes
    ''' the first row's PartNum when several rows match, or returns "" when none does. CustNum
    ''' arrives as text and goes unquoted into the filter, while the part number is quoted with
    ''' apostrophes doubled.
    ''' </summary>
    Public Function GetOurPartUseCustPart(ByVal CustNum As String, ByVal CustPart As String) As String
        Dim lastValue As Boolean = False
        Dim custX As New Epicor.Mfg.BO.CustXPrt(newSession.ConnectionPool)
        Dim custXDs As New Epicor.Mfg.BO.CustXPrtListDataSet()

        Dim sWhere As String = "CustNum = " & CustNum & " and XPartNum = '" & Replace(CustPart, "'", "''") & "'"
        Dim ipage As Integer = 0
        Dim itpage As Integer = 0

        custXDs = custX.GetList(sWhere, ipage, itpage, lastValue)
        If custXDs.Tables(0).Rows.Count > 0 Then
            Return custXDs.Tables(0).Rows(0).Item("PartNum")
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Returns the customer number of the first customer whose CustID matches, or 0 when none does.
    ''' Apostrophes in the ID are doubled so it stays inside the quoted literal.
    ''' </summary>
    Public Function GetCustNum(ByVal CustID As String) As Integer
        Dim customer As New Epicor.Mfg.BO.Customer(newSession.ConnectionPool)
        Dim customerDs As New Epicor.Mfg.BO.CustomerListDataSet()

        Dim sWhere As String = "CustID = '" & Replace(CustID, "'", "''") & "'"
        Dim curPage As Integer
        Dim totPage As Integer
        curPage = 0
        totPage = 0
        Dim lastValue As Boolean = False

        customerDs = customer.GetList(sWhere, curPage, totPage, lastValue)
        If customerDs.Tables(0).Rows.Count > 0 Then
            Return customerDs.Tables(0).Rows(0).Item("CustNum")
        End If
        Return 0
    End Function


    ''' <summary>
    ''' True when at least one terms record has this code. The filter quotes the code with
    ''' apostrophes doubled and the result is a row count above 0, the same pattern as the FOB and
    ''' ship-via checks below.
    ''' </summary>
    Public Function VaildTerms(ByVal TermsID As String) As Boolean
        Dim termsEntry As New Epicor.Mfg.BO.Terms(newSession.ConnectionPool)
        Dim termsEntryDs As New Epicor.Mfg.BO.TermsListDataSet

        Dim sWhere As String = "TermsCode = '" & Replace(TermsID, "'", "''") & "'"
        Dim ipage As Integer = 0
        Dim itpage As Integer = 0

        termsEntryDs = termsEntry.GetList(sWhere, ipage, itpage, False)
        If termsEntryDs.Tables(0).Rows.Count > 0 Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' True when at least one FOB record has this code.
    ''' </summary>
    Public Function VaildFOB(ByVal FOB As String) As Boolean
        Dim fobEntry As New Epicor.Mfg.BO.Fob(newSession.ConnectionPool)
        Dim fobEntryDs As New Epicor.Mfg.BO.FobListDataSet

        Dim sWhere As String = "FOB = '" & Replace(FOB, "'", "''") & "'"
        Dim ipage As Integer = 0
        Dim itpage As Integer = 0

        fobEntryDs = fobEntry.GetList(sWhere, ipage, itpage, False)
        If fobEntryDs.Tables(0).Rows.Count > 0 Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' True when at least one ship-via record has this code; the filter field is ShipVia.
    ''' </summary>
    Public Function VaildShipVia(ByVal ShipVia As String) As Boolean
        Dim shipviaEntry As New Epicor.Mfg.BO.ShipVia(newSession.ConnectionPool)
        Dim shipviaEntryDs As New Epicor.Mfg.BO.ShipViaListDataSet

        Dim sWhere As String = "ShipVia = '" & Replace(ShipVia, "'", "''") & "'"
        Dim ipage As Integer = 0
        Dim itpage As Integer = 0

        shipviaEntryDs = shipviaEntry.GetList(sWhere, ipage, itpage, False)
        If shipviaEntryDs.Tables(0).Rows.Count > 0 Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Accepts a name from the server listing only when it is a bare file name. It must hold no
    ''' character the platform forbids in file names, no directory part that Path.GetFileName would
    ''' strip, and must not be "." or "..". The import joins accepted names to the log folder path.
    ''' Example: "sub/po.txt" is rejected, while "po.txt" is accepted.
    ''' </summary>
    Private Function IsLocalFileName(ByVal FileName As String) As Boolean
        If FileName.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then Return False
        Return FileName = Path.GetFileName(FileName) AndAlso FileName <> "." AndAlso FileName <> ".."
    End Function

    ''' <summary>
    ''' Builds a fresh NewFTP for the given host on each call, replacing the previous one.
    ''' "SOLTELIO" selects the inbound host and anything else the outbound one. The result is True
    ''' on both paths.
    ''' </summary>
    Public Function ConnectionFTPServer(ByVal Company As String, ByVal Server As String, ByVal UserID As String, ByVal Password As String, ByVal Folder As String) As Boolean
        If Company = "SOLTELIO" Then
            ftpSoltelio = New NewFTP()
            ' FtpWeb receives server, folder, user and password in that order. The callers still
            ' move to the folder with GotoDirectory before their transfers.
            ftpSoltelio.FtpWeb(Server, Folder, UserID, Password)
            ConnectionFTPServer = True
        Else
            ftpWeltaZo = New NewFTP()
            ftpWeltaZo.FtpWeb(Server, Folder, UserID, Password)
            ConnectionFTPServer = True
        End If
    End Function

End Module
