' Writes request logs and access statistics into named ranges of an Excel workbook by running OLE
' DB SQL commands on hdlDataConn. Each of the three request savers walks its list in order. The
' first record overwrites the existing row whose Domain equals a fixed literal, and each later
' record is inserted as a new row. A matching private helper adds that record's parameters in the
' positional order the SQL expects. The two SaveStatistiscInfo overloads write a single row,
' either by matching a criteria cell or by appending. Callers open the connection with
' OpenExcelConnection before any save and close it with CloseExcelConnection afterwards.
Imports System.Data.OleDb
Imports System.Threading
Imports ElvaRiaPackageUtil
Imports ElvaRiaPackageUtil.Log
Friend Class CvExcelDatabase
    Inherits ElvaRiaPackageUtil.CvExcelConnection

    ''' <summary>
    ''' Only forwards the workbook path to the base constructor; this class keeps no state of its
    ''' own.
    ''' </summary>
    Public Sub New(ByVal excelFilePath As String)
        MyBase.New(excelFilePath)
    End Sub

    ''' <summary>
    ''' Forwards to the base OpenConnection. The Save methods run commands on hdlDataConn, and
    ''' ExecuteNonQuery throws if that connection is not open, so call this before any save.
    ''' </summary>
    Public Sub OpenExcelConnection()
        MyBase.OpenConnection()
    End Sub

    ''' <summary>
    ''' Forwards to the base CloseConnection; call it once all saves for this workbook are done.
    ''' </summary>
    Public Sub CloseExcelConnection()
        MyBase.CloseConnection()
    End Sub

    ' para1 intTypeID
    ' para2 intRecordID
    ' para3 lpDomain
    ' para4 lpUser
    ' para5 lpMachine
    ' para6 lpDate
    ' para7 lpTime
    Public Sub SaveDetailsRequestInfo(ByVal rangeName As String, ByVal detailRequestList As List(Of CvDetailRequest))
        Dim strSql As String = Nothing
        ' Stays True until the first record's SQL has been chosen. It selects the UPDATE of the
        ' literal-Domain row for record one and INSERT for every later record. Example: a list of
        ' three records gives one UPDATE followed by two INSERTs.
        Dim firstData As Boolean = True

        ' An empty list runs no command and leaves the range unchanged.
        For Each detailRequest As CvDetailRequest In detailRequestList

            strSql = Nothing
            ' Copy of firstData kept for the zero-rows log message, because firstData is already
            ' cleared by the time the command runs.
            Dim isFirstRow As Boolean = firstData
            ' Each record has its own Try, so a failing record is logged and the loop carries on
            ' with the next one; there is no outer handler in this method.
            Try
                If firstData Then
                    ' Reuses the range's existing row whose Domain matches the fixed literal
                    ' instead of appending. String.Format only fills in column and placeholder
                    ' names. The bracketed right-hand names such as [intTypeID] are bound as
                    ' parameters by position, not by name.
                    strSql = String.Format("UPDATE [{0}] SET [{1}]=[{2}], [{3}]=[{4}], [{5}]=[{6}], [{7}]=[{8}], [{9}]=[{10}], [{11}]=[{12}], [{13}]=[{14}] WHERE [{15}] LIKE '{16}';", rangeName, _
                                           "TypeID", "intTypeID", _
                                           "RecordID", "intRecordID", _
                                           "Domain", "lpDomain", _
                                           "User", "lpUser", _
                                           "Machine", "lpMachine", _
                                           "RequestDate", "lpDate", _
                                           "RequestTime", "lpTime", _
                                           "Domain", "{3623A0F6-FA29-475e-A000-EEC06B1F1450}")
                    ' Cleared as soon as the SQL is chosen, before execution. If this UPDATE fails
                    ' or matches no row, later records still go to INSERT, and the first record is
                    ' not retried.
                    firstData = False
                Else
                    ' Later records append a row. Column order here must match the order in which
                    ' AddDetailRequestParametersToCommand adds its parameters, because OLE DB
                    ' binds them by position.
                    strSql = "INSERT INTO [" & rangeName & "]([TypeID], [RecordID], [Domain], [User], [Machine], [RequestDate], [RequestTime]) VALUES(" & _
                                                    "[intTypeID], " & _
                                                    "[intRecordID], " & _
                                                    "[lpDomain], " & _
                                                    "[lpUser], " & _
                                                    "[lpMachine], " & _
                                                    "[lpDate], " & _
                                                    "[lpTime] )"
                End If

                ' Using disposes the command after each record, while hdlDataConn itself remains
                ' in use for the next iteration.
                Using cmd As New OleDbCommand(strSql, hdlDataConn)
                    AddDetailRequestParametersToCommand(detailRequest, cmd)

                    ' For the first record, a result of 0 means no row had the literal Domain
                    ' value, so that record was not written anywhere.
                    Dim effectedRows As Integer = cmd.ExecuteNonQuery()
                    If effectedRows = 0 Then
                        ' Zero affected rows is only logged at detail level and not raised; the
                        ' loop continues as if the record had been saved.
                        CvLog.RecordMessage(Nothing, String.Format("Cannot update row in Excel. Range Name: {0}; First row: {1}", rangeName, isFirstRow), "{A4878CC8-D920-4776-A6DC-77BAAEB90E9D}", CvLog.MessageDetailLevel.DetailMessage)
                    End If
                End Using

            Catch objException As ThreadAbortException
                ' Thread aborts are passed on so the general handler below does not log and
                ' swallow them.
                Throw objException
            Catch objException As Exception
                ' Any other failure is logged and not rethrown, so the method returns normally
                ' even if every record failed.
                CvLog.RecordMessage(objException, String.Format("Error occurred while updating detail request log table. Range Name: {0}", rangeName), "{92866C67-F78A-43fb-AA8B-51AD82626E83}", CvLog.MessageDetailLevel.DetailMessage)
            End Try
        Next
    End Sub

    ' para1 intTypeID
    ' para2 lpFileName
    ' para3 lpDomain
    ' para4 lpUser
    ' para5 lpMachine
    ' para6 lpDate
    ' para7 lpTime
    Public Sub SaveBinaryRequestInfo(ByVal rangeName As String, ByVal binaryRequestList As List(Of CvBinaryRequest))
        Dim strSql As String = Nothing
        ' Same first-record rule as SaveDetailsRequestInfo: record one UPDATEs the row whose
        ' Domain matches the literal, and later records INSERT.
        Dim firstData As Boolean = True

        ' The outer Try covers failures outside the per-record handler, such as For Each on a
        ' Nothing list; those are logged and rethrown.
        Try
            For Each binaryRequest As CvBinaryRequest In binaryRequestList

                strSql = Nothing
                ' Per-record handler: errors here go to CvLog at detail level, and the loop moves
                ' on to the next record.
                Try
                    If firstData Then
                        ' The WHERE literal is the same one SaveDetailsRequestInfo uses, so this
                        ' range also needs a row with that Domain value for the first record to be
                        ' stored.
                        strSql = "UPDATE [" & rangeName & "] " & _
                                 "SET [TypeID] = [intTypeID], " & _
                                     "[FileName] = [lpFileName], " & _
                                     "[Domain] = [lpDomain], " & _
                                     "[User] = [lpUser], " & _
                                     "[Machine] = [lpMachine], " & _
                                     "[RequestDate] = [lpDate], " & _
                                     "[RequestTime] = [lpTime] " & _
                                 "WHERE [Domain] LIKE '{3623A0F6-FA29-475e-A000-EEC06B1F1450}'"
                        ' Cleared before execution, so a failing first UPDATE does not make the
                        ' next record attempt the UPDATE again.
                        firstData = False
                    Else
                        ' FileName is second in the column list, matching lpFileName as the second
                        ' parameter added by AddBinaryRequestParametersToCommand.
                        strSql = "INSERT INTO [" & rangeName & "]([TypeID], [FileName], [Domain], [User], [Machine], [RequestDate], [RequestTime]) VALUES(" & _
                                                        "[intTypeID], " & _
                                                        "[lpFileName], " & _
                                                        "[lpDomain], " & _
                                                        "[lpUser], " & _
                                                        "[lpMachine], " & _
                                                        "[lpDate], " & _
                                                        "[lpTime] )"
                    End If

                    Using cmd As New OleDbCommand(strSql, hdlDataConn)
                        AddBinaryRequestParametersToCommand(binaryRequest, cmd)

                        ' Zero affected rows is logged only; the record still counts as processed.
                        Dim effectedRows As Integer = cmd.ExecuteNonQuery()
                        If effectedRows = 0 Then
                            CvLog.RecordMessage(Nothing, String.Format("Cannot update row in Excel. Range Name: {0}", rangeName), "{00AAEF4A-763C-4c98-AE7C-7D7EADB47A14}", CvLog.MessageDetailLevel.DetailMessage)
                        End If
                    End Using

                Catch objException As ThreadAbortException
                    ' Rethrown so the outer handler's own ThreadAbortException clause passes it up
                    ' unchanged.
                    Throw objException
                Catch objException As Exception
                    CvLog.RecordMessage(objException, String.Format("Error occurred while updating binary request log table. Range Name: {0}", rangeName), "{92866C67-F78A-43fb-AA8B-51AD82626E83}", CvLog.MessageDetailLevel.DetailMessage)
                End Try
            Next
        Catch objException As ThreadAbortException
            Throw objException
        Catch objException As Exception
            ' Logged through LoggerManager and then rethrown, so callers see failures that happen
            ' outside a single record.
            LoggerManager(Of CvLogger).RecordMessage(objException, String.Format("Error occurred while updating binary request table. Range Name: {0}", rangeName), "{DB14C13D-91F1-4476-A5AB-9365BFE602FE}")
            Throw objException
        End Try
    End Sub


    ' para1 intTypeID
    ' para2 lpDomain
    ' para3 lpUser
    ' para4 lpMachine
    ' para5 lpDate
    ' para6 lpTime
    Public Sub SaveSearchRequestInfo(ByVal rangeName As String, ByVal searchRequestList As List(Of CvSearchRequest))
        Dim strSql As String = Nothing
        ' Same first-record rule as the other two savers: UPDATE of the literal-Domain row once,
        ' then INSERT.
        Dim firstData As Boolean = True

        Try
            ' A Nothing list throws when enumeration starts; the outer Catch logs it and rethrows
            ' it.
            For Each searchRequest As CvSearchRequest In searchRequestList

                strSql = Nothing
                Try
                    ' Unlike the other two savers, no record identifier or file name column is
                    ' written. The six values are TypeID, Domain, User, Machine, date and time, in
                    ' that order.
                    If firstData Then
                        strSql = "UPDATE [" & rangeName & "] " & _
                                 "SET [TypeID] = [intTypeID], " & _
                                     "[Domain] = [lpDomain], " & _
                                     "[User] = [lpUser], " & _
                                     "[Machine] = [lpMachine], " & _
                                     "[RequestDate] = [lpDate], " & _
                                     "[RequestTime] = [lpTime] " & _
                                 "WHERE [Domain] LIKE '{3623A0F6-FA29-475e-A000-EEC06B1F1450}'"
                        ' Cleared before execution, so only the first record ever attempts the
                        ' UPDATE.
                        firstData = False
                    Else
                        strSql = "INSERT INTO [" & rangeName & "]([TypeID], [Domain], [User], [Machine], [RequestDate], [RequestTime]) VALUES(" & _
                                                        "[intTypeID], " & _
                                                        "[lpDomain], " & _
                                                        "[lpUser], " & _
                                                        "[lpMachine], " & _
                                                        "[lpDate], " & _
                                                        "[lpTime] )"
                    End If

                    Using cmd As New OleDbCommand(strSql, hdlDataConn)
                        ' Adds six parameters in the order the SQL text names them; changing one
                        ' side without the other shifts values into the wrong columns.
                        AddSearchRequestParameterToCommand(searchRequest, cmd)

                        Dim effectedRows As Integer = cmd.ExecuteNonQuery()
                        If effectedRows = 0 Then
                            ' No matching row is logged only, at detail level.
                            CvLog.RecordMessage(Nothing, String.Format("Cannot update row in Excel. Range Name: {0}", rangeName), "{95BB888B-1813-47eb-8704-4CFFA2225F3F}", CvLog.MessageDetailLevel.DetailMessage)
                        End If
                    End Using

                Catch objException As ThreadAbortException
                    Throw objException
                Catch objException As Exception
                    ' The exception is logged and the loop continues with the next search record.
                    CvLog.RecordMessage(objException, String.Format("Error occurred while updating search request log table. Range Name: {0}", rangeName), "{BA906621-6031-41fb-BB22-D89C0D75F388}", CvLog.MessageDetailLevel.DetailMessage)
                End Try
            Next
        Catch objException As ThreadAbortException
            Throw objException
        Catch objException As Exception
            ' Errors that escape the loop are logged and rethrown to the caller.
            LoggerManager(Of CvLogger).RecordMessage(objException, String.Format("Error occurred while updating search request table. Range Name: {0}", rangeName), "{DB14C13D-91F1-4476-A5AB-9365BFE602FE}")
            Throw objException
        End Try
    End Sub


    ''' <summary>
    ''' Updates one cell in the row whose criteria column equals criteria.Content, writing
    ''' content.Content into the content column. Errors are logged and not rethrown, unlike in the
    ''' other overload.
    ''' </summary>
    Public Sub SaveStatistiscInfo(ByVal rangeName As String, ByVal criteria As CvExcelCellContent, ByVal content As CvExcelCellContent)
        Dim strSql As String = Nothing

        Try
            ' Column names are F followed by the number, so ColumnNumber 3 gives F3. A Nothing
            ' criteria or content throws here, and the Catch logs which arguments were present.
            Dim criteriaCellName As String = "F" & criteria.ColumnNumber
            Dim contentCellName As String = "F" & content.ColumnNumber

            ' Example: range Stats, content column 4 and criteria column 1 give UPDATE [Stats] SET
            ' F4=[Para2] WHERE F1=[Para3];. Para2 must be added before Para3 because the
            ' parameters bind by position.
            strSql = String.Format("UPDATE [{0}] SET {1}=[{2}] WHERE {3}=[{4}];", rangeName, _
                                   contentCellName, "Para2", _
                                   criteriaCellName, "Para3")
            Using cmdUpdateRange As New OleDbCommand(strSql, hdlDataConn)

                Dim parameter As OleDbParameter = Nothing

                ' Numeric text is sent as a Double, so "12" is written as the number 12; anything
                ' else is sent as text.
                If IsNumeric(content.Content) Then
                    parameter = New OleDbParameter("Para2", OleDbType.Double)

                    parameter.Value = CDbl(content.Content)
                Else
                    parameter = New OleDbParameter("Para2", OleDbType.LongVarChar)

                    parameter.Value = content.Content
                End If
                cmdUpdateRange.Parameters.Add(parameter)

                ' The criteria value follows the same rule, so it is compared as a number when
                ' IsNumeric accepts it and as text otherwise.
                If IsNumeric(criteria.Content) Then
                    parameter = New OleDbParameter("Para3", OleDbType.Double)

                    parameter.Value = CDbl(criteria.Content)
                Else
                    parameter = New OleDbParameter("Para3", OleDbType.LongVarChar)

                    parameter.Value = criteria.Content
                End If
                cmdUpdateRange.Parameters.Add(parameter)

                ' A criteria value that matches no row leaves the sheet unchanged and is only
                ' logged.
                Dim effectedRows As Integer = cmdUpdateRange.ExecuteNonQuery()
                If effectedRows = 0 Then
                    CvLog.RecordMessage(Nothing, String.Format("Cannot update row in Excel. Range Name: {0}", rangeName), "{D893C888-3CF4-4bca-BB1D-9DD20242FDC7}", CvLog.MessageDetailLevel.DetailMessage)
                End If
            End Using

        Catch objException As ThreadAbortException
            Throw objException
        Catch objException As Exception
            ' Each branch includes only the arguments that are not Nothing, so building the
            ' message cannot itself throw on a null argument.
            If (Not criteria Is Nothing) And (Not content Is Nothing) Then
                LoggerManager(Of CvLogger).RecordMessage(objException, "Error occurred while updating named range." & vbNewLine & _
                                                            "Range Name: " & rangeName & vbNewLine & _
                                                            "Criteria Column Number: " & criteria.ColumnNumber & vbNewLine & _
                                                            "Criteria Column Content: " & criteria.Content & vbNewLine & _
                                                            "Content Column Number: " & content.ColumnNumber & vbNewLine & _
                                                            "Content: " & content.Content, "{7CF53B66-97DD-47a1-91F7-F9D8CB8BD7F9}")
            ElseIf (Not criteria Is Nothing) Then
                LoggerManager(Of CvLogger).RecordMessage(objException, "Error occurred while updating named range." & vbNewLine & _
                                                            "Range Name: " & rangeName & vbNewLine & _
                                                            "Criteria Column Number: " & criteria.ColumnNumber & vbNewLine & _
                                                            "Criteria Column Content: " & criteria.Content, "{3F8234B3-6BD1-4d93-A07C-4757C328DC0E}")
            ElseIf (Not content Is Nothing) Then
                LoggerManager(Of CvLogger).RecordMessage(objException, "Error occurred while updating named range." & vbNewLine & _
                                                            "Range Name: " & rangeName & vbNewLine & _
                                                            "Content Column Number: " & content.ColumnNumber & vbNewLine & _
                                                            "Content Column Content: " & content.Content, "{D9866811-F4ED-4e69-B476-C0257FBDE899}")
            Else
                LoggerManager(Of CvLogger).RecordMessage(objException, "Error occurred while updating named range." & vbNewLine & _
                                                            "Range Name: " & rangeName, "{1854C2EE-2C34-4a60-95F4-A0FC7623F085}")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Writes a title and access-count pair. With a non-empty criteria title it rewrites the row
    ''' whose first column matches that title; otherwise it appends a new two-cell row. Errors are
    ''' logged and rethrown.
    ''' </summary>
    Public Sub SaveStatistiscInfo(ByVal rangeName As String, ByVal criteria As CvExcelStatisticsCells, ByVal content As CvExcelStatisticsCells)
        Dim isAppend As Boolean = True
        Dim criteriaCellName As String = String.Empty
        Dim contentCellName As String = String.Empty
        Dim rankCellName As String = String.Empty
        Dim strSql As String = String.Empty

        Try
            ' isAppend ends up True only when criteria has a non-empty Title, and True selects the
            ' UPDATE branch; a Nothing criteria or empty Title selects INSERT.
            If (criteria Is Nothing) OrElse (String.IsNullOrEmpty(criteria.Title)) Then
                isAppend = False
            End If

            ' The title is kept in F1 and the count in F2. The row is found by F1 and rewritten
            ' through that same column.
            rankCellName = "F" & 1
            criteriaCellName = "F" & 1
            contentCellName = "F" & 2

            If isAppend Then
                ' Example: criteria.Title "Reports", content.Title "Reports" and AccessCount 17
                ' set F1 to 'Reports' and F2 to '17' in the row whose F1 is LIKE 'Reports'. The
                ' title is used as a LIKE pattern, so any wildcard characters in it match by
                ' pattern.
                strSql = String.Format("UPDATE [{0}] SET {1}=[{2}], {3}= [{4}] WHERE {5} LIKE [{6}];", rangeName, _
                                             criteriaCellName, "Para2", _
                                             contentCellName, "Para3", _
                                             rankCellName, "Para4")
            Else
                ' There is no column list, so the values go into the range's first two columns in
                ' order: title, then count.
                strSql = String.Format("INSERT INTO [{0}] VALUES([{1}], [{2}]);", rangeName, "Para2", "Para3")
            End If

            Using cmdUpdateRange As New OleDbCommand(strSql, hdlDataConn)
                Dim parameter As OleDbParameter = Nothing

                ' content is required. A Nothing content throws here and ends in the Catch, which
                ' logs the error and rethrows it.
                parameter = New OleDbParameter("Para2", OleDbType.LongVarChar)
                parameter.Value = content.Title
                cmdUpdateRange.Parameters.Add(parameter)

                parameter = New OleDbParameter("Para3", OleDbType.LongVarChar)
                ' The count is written as text through ToString, not as a number.
                parameter.Value = content.AccessCount.ToString
                cmdUpdateRange.Parameters.Add(parameter)

                ' Para4 is the WHERE value of the UPDATE and is added whenever criteria is not
                ' Nothing.
                If Not criteria Is Nothing Then
                    parameter = New OleDbParameter("Para4", OleDbType.LongVarChar)
                    parameter.Value = criteria.Title
                    cmdUpdateRange.Parameters.Add(parameter)
                End If

                ' Zero rows, for example when no F1 matches the criteria title, is logged but no
                ' row is appended in its place.
                Dim effectedRows As Integer = cmdUpdateRange.ExecuteNonQuery()
                If effectedRows = 0 Then
                    CvLog.RecordMessage(Nothing, "Cannot update row in Excel." & vbNewLine & _
                                                 "Range Name: " & rangeName, "{963B830C-C2C3-40ee-BE72-6A4C0127F18E}", CvLog.MessageDetailLevel.DetailMessage)
                End If
            End Using
        Catch objException As ThreadAbortException
            Throw objException
        Catch objException As Exception
            If rangeName Is Nothing Then rangeName = String.Empty
            If (Not criteria Is Nothing) And (Not content Is Nothing) Then
                LoggerManager(Of CvLogger).RecordMessage(objException, "Error occurred while updating named range." & vbNewLine & _
                                                            "Range Name: " & rangeName & vbNewLine & _
                                                            "Criteria Content: " & criteria.Title & vbNewLine & _
                                                            "Content: " & content.Title, "{0342BCD3-2154-4337-B741-92E5974E7F40}")
            ElseIf (Not criteria Is Nothing) Then
                LoggerManager(Of CvLogger).RecordMessage(objException, "Error occurred while updating named range." & vbNewLine & _
                                                            "Range Name: " & rangeName & vbNewLine & _
                                                            "Criteria Content: " & criteria.Title, "{FE8BAB60-ACB3-40bc-BC58-1413D3FD082C}")
            ElseIf (Not content Is Nothing) Then
                LoggerManager(Of CvLogger).RecordMessage(objException, "Error occurred while updating named range." & vbNewLine & _
                                                            "Range Name: " & rangeName & vbNewLine & _
                                                            "Title: " & content.Title, "{B8CE96EC-5C94-4c17-9DC8-0AFAFBC3DBEF}")
            Else
                LoggerManager(Of CvLogger).RecordMessage(objException, "Error occurred while updating named range." & vbNewLine & _
                                                            "Range Name: " & rangeName, "{5B8DB0D6-CDDB-4c97-9CC7-76B32AD6FA3A}")
            End If

            ' Rethrown after logging, so callers must handle failures of this overload.
            Throw objException
        End Try
    End Sub

    ''' <summary>
    ''' Adds seven parameters in the exact order SaveDetailsRequestInfo's UPDATE and INSERT use
    ''' them. OLE DB binds text commands by position, so reordering these Adds moves values into the
    ''' wrong columns.
    ''' </summary>
    Private Sub AddDetailRequestParametersToCommand(ByVal detailRequest As CvDetailRequest, ByVal cmd As OleDbCommand)
        Dim cmdTypeIDParameter As New OleDbParameter("intTypeID", OleDbType.Integer)
        ' Command is sent as an Integer and lands in TypeID.
        cmdTypeIDParameter.Value = detailRequest.Command
        cmd.Parameters.Add(cmdTypeIDParameter)

        Dim recordIDParameter As New OleDbParameter("intRecordID", OleDbType.Integer)
        recordIDParameter.Value = detailRequest.RecordID
        cmd.Parameters.Add(recordIDParameter)

        Dim domainParameter As New OleDbParameter("lpDomain", OleDbType.LongVarChar)
        ' A missing ClientDetails or an empty Domain is sent as an empty string, so this parameter
        ' never carries Nothing.
        If Not detailRequest.ClientDetails Is Nothing AndAlso Not String.IsNullOrEmpty(detailRequest.ClientDetails.Domain) Then
            domainParameter.Value = detailRequest.ClientDetails.Domain
        Else
            domainParameter.Value = String.Empty
        End If
        cmd.Parameters.Add(domainParameter)

        Dim userParameter As New OleDbParameter("lpUser", OleDbType.LongVarChar)
        If Not detailRequest.ClientDetails Is Nothing AndAlso Not String.IsNullOrEmpty(detailRequest.ClientDetails.User) Then
            userParameter.Value = detailRequest.ClientDetails.User
        Else
            userParameter.Value = String.Empty
        End If
        cmd.Parameters.Add(userParameter)

        Dim machineParameter As New OleDbParameter("lpMachine", OleDbType.LongVarChar)
        If Not detailRequest.ClientDetails Is Nothing AndAlso Not String.IsNullOrEmpty(detailRequest.ClientDetails.Machine) Then
            machineParameter.Value = detailRequest.ClientDetails.Machine
        Else
            machineParameter.Value = String.Empty
        End If
        cmd.Parameters.Add(machineParameter)

        Dim dateParameter As New OleDbParameter("lpDate", OleDbType.LongVarChar)
        ' Date and time are stored as text in the current culture's short formats, so the stored
        ' strings depend on the culture the process runs under.
        dateParameter.Value = detailRequest.RequestDate.ToShortDateString
        cmd.Parameters.Add(dateParameter)

        Dim timeParameter As New OleDbParameter("lpTime", OleDbType.LongVarChar)
        timeParameter.Value = detailRequest.RequestTime.ToShortTimeString
        cmd.Parameters.Add(timeParameter)
    End Sub

    ''' <summary>
    ''' Same order as SaveBinaryRequestInfo's SQL: TypeID, lpFileName, Domain, User, Machine, date,
    ''' time.
    ''' </summary>
    Private Sub AddBinaryRequestParametersToCommand(ByVal binaryRequest As CvBinaryRequest, ByVal cmd As OleDbCommand)
        Dim cmdTypeIDParameter As New OleDbParameter("intTypeID", OleDbType.Integer)
        cmdTypeIDParameter.Value = binaryRequest.Command
        cmd.Parameters.Add(cmdTypeIDParameter)

        Dim fileName As New OleDbParameter("lpFileName", OleDbType.LongVarChar)
        If Not binaryRequest.BinaryFile Is Nothing Then
            ' ID and Extension are joined with no separator, so any dot must come from Extension:
            ' ID 42 with ".pdf" gives "42.pdf". A Nothing BinaryFile gives an empty name.
            fileName.Value = String.Format("{0}{1}", binaryRequest.BinaryFile.ID, binaryRequest.BinaryFile.Extension)
        Else
            fileName.Value = String.Empty
        End If
        cmd.Parameters.Add(fileName)

        Dim domainParameter As New OleDbParameter("lpDomain", OleDbType.LongVarChar)
        ' Missing client details fall back to empty strings, as in the other helpers.
        If Not binaryRequest.ClientDetails Is Nothing AndAlso Not String.IsNullOrEmpty(binaryRequest.ClientDetails.Domain) Then
            domainParameter.Value = binaryRequest.ClientDetails.Domain
        Else
            domainParameter.Value = String.Empty
        End If
        cmd.Parameters.Add(domainParameter)

        Dim userParameter As New OleDbParameter("lpUser", OleDbType.LongVarChar)
        If Not binaryRequest.ClientDetails Is Nothing AndAlso Not String.IsNullOrEmpty(binaryRequest.ClientDetails.User) Then
            userParameter.Value = binaryRequest.ClientDetails.User
        Else
            userParameter.Value = String.Empty
        End If
        cmd.Parameters.Add(userParameter)

        Dim machineParameter As New OleDbParameter("lpMachine", OleDbType.LongVarChar)
        If Not binaryRequest.ClientDetails Is Nothing AndAlso Not String.IsNullOrEmpty(binaryRequest.ClientDetails.Machine) Then
            machineParameter.Value = binaryRequest.ClientDetails.Machine
        Else
            machineParameter.Value = String.Empty
        End If
        cmd.Parameters.Add(machineParameter)

        Dim dateParameter As New OleDbParameter("lpDate", OleDbType.LongVarChar)
        ' Short date and time strings follow the current culture.
        dateParameter.Value = binaryRequest.RequestDate.ToShortDateString
        cmd.Parameters.Add(dateParameter)

        Dim timeParameter As New OleDbParameter("lpTime", OleDbType.LongVarChar)
        timeParameter.Value = binaryRequest.RequestTime.ToShortTimeString
        cmd.Parameters.Add(timeParameter)
    End Sub

    ''' <summary>
    ''' Six parameters, the same as the other helpers without RecordID or FileName, in the order
    ''' SaveSearchRequestInfo's SQL names them.
    ''' </summary>
    Private Sub AddSearchRequestParameterToCommand(ByVal searchRequest As CvSearchRequest, ByVal cmd As OleDbCommand)
        Dim cmdTypeIDParameter As New OleDbParameter("intTypeID", OleDbType.Integer)
        cmdTypeIDParameter.Value = searchRequest.Command
        cmd.Parameters.Add(cmdTypeIDParameter)

        Dim domainParameter As New OleDbParameter("lpDomain", OleDbType.LongVarChar)
        ' A missing ClientDetails or an empty field is sent as an empty string.
        If Not searchRequest.ClientDetails Is Nothing AndAlso Not String.IsNullOrEmpty(searchRequest.ClientDetails.Domain) Then
            domainParameter.Value = searchRequest.ClientDetails.Domain
        Else
            domainParameter.Value = String.Empty
        End If
        cmd.Parameters.Add(domainParameter)

        Dim userParameter As New OleDbParameter("lpUser", OleDbType.LongVarChar)
        If Not searchRequest.ClientDetails Is Nothing AndAlso Not String.IsNullOrEmpty(searchRequest.ClientDetails.User) Then
            userParameter.Value = searchRequest.ClientDetails.User
        Else
            userParameter.Value = String.Empty
        End If
        cmd.Parameters.Add(userParameter)

        Dim machineParameter As New OleDbParameter("lpMachine", OleDbType.LongVarChar)
        If Not searchRequest.ClientDetails Is Nothing AndAlso Not String.IsNullOrEmpty(searchRequest.ClientDetails.Machine) Then
            machineParameter.Value = searchRequest.ClientDetails.Machine
        Else
            machineParameter.Value = String.Empty
        End If
        cmd.Parameters.Add(machineParameter)

        Dim dateParameter As New OleDbParameter("lpDate", OleDbType.LongVarChar)
        ' Stored as culture-dependent short date and time text, matching the other two helpers.
        dateParameter.Value = searchRequest.RequestDate.ToShortDateString
        cmd.Parameters.Add(dateParameter)

        Dim timeParameter As New OleDbParameter("lpTime", OleDbType.LongVarChar)
        timeParameter.Value = searchRequest.RequestTime.ToShortTimeString
        cmd.Parameters.Add(timeParameter)
    End Sub


End Class
