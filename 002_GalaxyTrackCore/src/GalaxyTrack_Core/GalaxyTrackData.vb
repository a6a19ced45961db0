' Serves station requests over WCF. Each public operation takes the caller's remote IP, opens its
' own SqlConnection, and resolves the caller against dbo.StationMaster through InitStation; it
' does its real work only when that lookup succeeds. Recognised requests raise shared events, so
' subscribers hear from every service instance. OpenConnection keeps two shared DatabaseStatus
' objects and raises DBConnectionStateChange only when one of them changes state. GetSalesData
' reads a serial range through linked-server OPENQUERY calls and moves its start past the highest
' serial already stored in dbo.MidalorTagData.
Imports System.Data.SqlClient
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.Text.RegularExpressions

Imports AppDataPaths
Imports GalaxyTrackHostLibrary
Imports RenleTro.Data
Imports RenleTro.Data.SqlConnectionManager
Imports RenleTro.GalaxyTrack.Midalor
Imports RenleTro.Logger


Namespace GalaxyTrack_Core

''' <summary>
''' Implements the public service(s) interface.
''' <para>This provides the functionality for stations to get their settings and report Midalor results</para>
''' </summary>
Public Class GalaxyTrackData
    Implements IGalaxyTrackData

    ''' <summary>
    ''' StationLogOn raises this with Not SM.IsError, and StationLogOff always raises it with False.
    ''' Both do so only after the database opened, whether or not the station was found.
    ''' </summary>
    Public Delegate Sub ClientConnectionChangeDelegate(StnMaster As StationMaster, IsLoggedOn As Boolean)
    Public Shared Event ClientConnectionChanged As ClientConnectionChangeDelegate

    ''' <summary>
    ''' Raised only by SetStationStatus_v2, and only when the caller's IP matched a StationMaster
    ''' row.
    ''' </summary>
    Public Delegate Sub ClientStatusUpdatedDelegate(StnMaster As StationMaster, Status As StationStatus)
    Public Shared Event ClientStatusUpdate As ClientStatusUpdatedDelegate

    ''' <summary>
    ''' TransactionType is one of the literal strings "IsSerialNumberDuplicate", "SalesData" or
    ''' "TagObservation", set by the method that raises it.
    ''' </summary>
    Public Delegate Sub ClientTransactionReceivedDelegate(StnMaster As StationMaster, TransactionType As String)
    Public Shared Event ClientTransactionReceived As ClientTransactionReceivedDelegate

    ''' <summary>
    ''' Raised from SetSQLState and SetMidalorState with the status object whose IsOpen just
    ''' flipped.
    ''' </summary>
    Public Shared Event DBConnectionStateChange As DatabaseStateChangedDelegate

    ''' <summary>
    ''' Both statuses start with IsOpen False. The first successful OpenConnection against a
    ''' matching data source therefore counts as a transition and raises DBConnectionStateChange.
    ''' </summary>
    Private Shared _SQL As New DatabaseStatus("SQL Server", False, "")
    Private Shared _MidalorDB As New DatabaseStatus("Midalor", False, "")

    ''' <summary>
    ''' Counts rows in dbo.MidalorTagData with the same serial and customer, so the same serial
    ''' under another customer is not a duplicate. IsDuplicate is preset to True, which means a
    ''' database failure, an unknown station or a query exception all answer "duplicate".
    ''' </summary>
    Public Function IsSerialNumberDuplicate(ByVal CustomerNbr As String, ByVal SerialNumber As String, ByRef IsDuplicate As Boolean) As StationReply Implements IGalaxyTrackData.IsSerialNumberDuplicate
        Dim sw = Stopwatch.StartNew
        Dim ClientIP As String = GetClientIP()
        ' Every branch below replaces this reply or overwrites its code and message, so
        ' ErrorCode.Undefined does not reach the caller from this method.
        Dim StnMsg As New StationReply(ErrorCode.Undefined, "stephen - nondefinitely undefined")
        Dim SM As StationMaster = Nothing

        IsDuplicate = True

        Using SQLConn As SqlConnection = New SqlConnection(AppDataFolders.GetSqlConnectionString())
            If OpenConnection(SQLConn) Then
                SM = InitStation(SQLConn, ClientIP)

                ' An unknown IP copies the StationMaster error into the reply and raises no
                ' transaction event.
                If SM.IsError Then
                    StnMsg = New StationReply(SM)
                Else
                    Try
                        Using SQLCmdCountDuplicates As SqlCommand = SQLConn.CreateCommand
                            SQLCmdCountDuplicates.CommandText = "SELECT COUNT(*) FROM dbo.MidalorTagData WHERE (SerialNumber = @SerialNo) AND (CustomerNbr = @CustomerNbr)"
                            SQLCmdCountDuplicates.Parameters.AddWithValue("@SerialNo", SerialNumber)
                            SQLCmdCountDuplicates.Parameters.AddWithValue("@CustomerNbr", CustomerNbr)
                            ' COUNT(*) always returns one integer row, so ExecuteScalar is never
                            ' DBNull here.
                            Dim FoundCount As Integer = CInt(SQLCmdCountDuplicates.ExecuteScalar)
                            ' Any nonzero count becomes True. For example, 0 rows gives False,
                            ' while 1 or 3 rows give True.
                            IsDuplicate = CBool(FoundCount)
                            StnMsg.ErrMsg = ""
                            StnMsg.ErrCode = ErrorCode.NoError
                        End Using
                    Catch ex As Exception
                        ' IsDuplicate keeps its preset True when the count query throws.
                        StnMsg.ErrCode = ErrorCode.DatabaseError
                        StnMsg.ErrMsg = ex.Message
                    End Try

                    ' Raised after the Try, so a failed count query is reported to subscribers
                    ' too.
                    RaiseEvent ClientTransactionReceived(SM, "IsSerialNumberDuplicate")
                End If
            Else
                StnMsg = New StationReply(ErrorCode.DatabaseError, "Unable to connect to the database")
            End If
        End Using

        sw.Stop()
        Return StnMsg
    End Function

    ''' <summary>
    ''' Works in two phases on separate connections: the first only identifies the station and is
    ''' closed before the linked query runs. If that first connection cannot open, SM stays Nothing,
    ''' the second phase is skipped, and the caller gets the initial Undefined reply.
    ''' </summary>
    Public Function GetSalesData(ByVal ShopOrder As String) As SalesDataReply Implements IGalaxyTrackData.GetSalesData
        Dim sw = Stopwatch.StartNew
        Dim ClientIP As String = GetClientIP()
        Dim StnMsg As New SalesDataReply(ErrorCode.Undefined, "stephen - nondefinitely undefined")
        Dim SM As StationMaster = Nothing
        Dim RowCount As Integer = 0

        ' The linked server name from configuration is put into the SQL text, because OPENQUERY
        ' takes only literal query strings. @ShopOrder is therefore applied by the local server to
        ' the rows the remote queries return. Sales rows join production rows on SHOP_ORDER =
        ' SALES_ORDER, and serial log links join on REFERENCE_ID = ROWID.
        Dim LinkedSQL As String =
            "SELECT qry.CUSTOMER_NBR, qry.SALES_ORDER, tsll.BEGIN_SN, tsll.END_SN " &
            "FROM ((SELECT * FROM OPENQUERY([" & App.Configuration.MidalorLinkedDB & "], 'WEBPLUS.SALES')) AS qry " &
            "  INNER JOIN (SELECT * FROM OPENQUERY([" & App.Configuration.MidalorLinkedDB & "], " &
            "'SELECT tph.SHOP_ORDER, tpd.ROWID FROM WEBPLUS.PROD_HEADER tph INNER JOIN WEBPLUS.PROD_DETAIL tpd ON (tpd.SHOP_ORDER = tph.SHOP_ORDER)')) AS tph " &
            "    ON (tph.SHOP_ORDER = qry.SALES_ORDER)) " &
            "   INNER JOIN (SELECT * FROM OPENQUERY([" & App.Configuration.MidalorLinkedDB & "], 'WEBPLUS.TOT_SERIAL_LOG_LINKS')) AS tsll " &
            "      ON (tsll.REFERENCE_ID = tph.ROWID) WHERE (tph.SHOP_ORDER = @ShopOrder)"

        Using LinkedConn As SqlConnection = New SqlConnection(AppDataFolders.GetSqlConnectionString())
            If OpenConnection(LinkedConn) Then
                SM = InitStation(LinkedConn, ClientIP)

                If SM.IsError Then
                    StnMsg = New SalesDataReply(SM)
                End If
            End If
        End Using

        ' The second phase runs only when a station was resolved without error.
        If SM IsNot Nothing AndAlso Not SM.IsError Then
            Using LinkedConn As SqlConnection = New SqlConnection(AppDataFolders.GetSqlConnectionString())
                If OpenConnection(LinkedConn) Then
                    Try
                        Using LinkedCmd As SqlCommand = LinkedConn.CreateCommand
                            LinkedCmd.CommandText = LinkedSQL
                            LinkedCmd.Parameters.AddWithValue("@ShopOrder", ShopOrder)

                            Using LinkedRdr As SqlDataReader = LinkedCmd.ExecuteReader
                                If LinkedRdr.HasRows Then
                                    ' Each row overwrites the same reply fields. Only RowCount
                                    ' shows whether the order was ambiguous, and the checks below
                                    ' reject any result other than exactly one row.
                                    While LinkedRdr.Read
                                        StnMsg.CustomerNumber = GetStringValue(LinkedRdr("CUSTOMER_NBR"), "", True)
                                        StnMsg.SalesOrder = GetStringValue(LinkedRdr("SALES_ORDER"), "", True)
                                        ' A NULL begin or end serial becomes ten zeros, which then
                                        ' goes through the same parsing and checks as real data.
                                        StnMsg.BeginSN = GetStringValue(LinkedRdr("BEGIN_SN"), "0000000000", True)
                                        StnMsg.EndSN = GetStringValue(LinkedRdr("END_SN"), "0000000000", True)
                                        RowCount += 1
                                    End While
                                End If
                            End Using

                            ' Several matching rows would make the range ambiguous, so the reply
                            ' carries this fixed code string as a DatabaseError.
                            If RowCount > 1 Then
                                StnMsg.ErrMsg = "SKRSPAN_0016"
                                StnMsg.ErrCode = ErrorCode.DatabaseError
                            ElseIf RowCount = 0 Then
                                StnMsg.ErrMsg = "Midalor sales order not found: " & ShopOrder
                                StnMsg.ErrCode = ErrorCode.DataNotAvailable
                            Else
                                Dim BeginNumber As String = String.Empty
                                Dim BeginPrefix As String = String.Empty
                                Dim EndNumber As String = String.Empty
                                Dim EndPrefix As String = String.Empty

                                ' Splits each end of the range into a letter prefix and trailing
                                ' digits. Only BeginPrefix is kept for the reply, since the next
                                ' check requires both prefixes to match.
                                If Not SerialParseNumberSegment(StnMsg.BeginSN, BeginPrefix, BeginNumber) Then
                                    StnMsg.ErrCode = ErrorCode.DatabaseError
                                    StnMsg.ErrMsg = "Cannot decode serial number: "
                                    GoTo ExitPoint
                                End If
                                If Not SerialParseNumberSegment(StnMsg.EndSN, EndPrefix, EndNumber) Then
                                    StnMsg.ErrCode = ErrorCode.DatabaseError
                                    StnMsg.ErrMsg = "Cannot decode serial number: "
                                    GoTo ExitPoint
                                End If

                                ' Both ends must share a prefix; for example, "AB0010" to "AC0020"
                                ' is rejected.
                                If BeginPrefix <> EndPrefix Then
                                    StnMsg.ErrCode = ErrorCode.DatabaseError
                                    StnMsg.ErrMsg = "Serial number prefix mismatch: "
                                    GoTo ExitPoint
                                End If

                                ' With equal prefixes, equal whole lengths mean equal digit
                                ' widths. The PadLeft below relies on that width.
                                If StnMsg.BeginSN.Length <> StnMsg.EndSN.Length Then
                                    StnMsg.ErrCode = ErrorCode.DatabaseError
                                    StnMsg.ErrMsg = "Serial number lengths mismatch: "
                                    GoTo ExitPoint
                                End If

                                ' Use ULongs here to allow for wider ranges
                                Dim beginCnt As ULong = CULng(BeginNumber)
                                ' A digit string too large for a ULong throws OverflowException.
                                ' The outer Catch then reports it as a DatabaseError carrying the
                                ' exception message.
                                Dim endCnt As ULong = CULng(EndNumber)
                                ' For example, begin "A00100" and end "A00050" give 100 > 50, so
                                ' the range is rejected before any stored serials are checked.
                                If endCnt < beginCnt Then
                                    StnMsg.ErrCode = ErrorCode.DatabaseError
                                    StnMsg.ErrMsg = "End number < Begin number"
                                    GoTo ExitPoint
                                End If

                                ' If no earlier serial is found, or the lookup fails, NextCounter
                                ' stays 0 and the range starts at the business system's
                                ' BeginNumber. For example, a stored maximum of 157 gives
                                ' BeginNumber "000158" for a six-digit range: the digits keep
                                ' their width.
                                Dim NextCounter As Long = 0
                                ' Opens a third connection of its own. If it cannot open,
                                ' NextCounter keeps its 0 and the business begin number stands.
                                Using SQLConn As SqlConnection = New SqlConnection(AppDataFolders.GetSqlConnectionString())
                                    If OpenConnection(SQLConn) Then
                                        If GetNextSerialNumber(SQLConn, ShopOrder, StnMsg.SalesOrder, NextCounter) Then
                                            If NextCounter > 0 Then
                                                BeginNumber = CStr(NextCounter + 1).PadLeft(EndNumber.Length, "0"c)
                                            End If
                                        End If
                                    End If
                                End Using
                                ' A range already used up to its end number has no serials left.
                                If CULng(BeginNumber) > endCnt Then
                                    ' For example, with end "000500" and a stored maximum of 500,
                                    ' BeginNumber becomes "000501". That is 501 > 500, so the
                                    ' range is refused.
                                    StnMsg.ErrCode = ErrorCode.DatabaseError
                                    StnMsg.ErrMsg = "End number < Begin number"
                                    GoTo ExitPoint
                                End If
                                AppLogger.LogMsgUncond(LogLevel.Verbose, "NextCounter: {0}, BeginNumber: {1}", _
                                                       NextCounter.ToString, BeginNumber)
                                ' From here BeginSN and EndSN hold only digits, and the prefix
                                ' travels separately. For example, "ABC000100" to "ABC000500" with
                                ' a stored maximum of 157 gives Prefix "ABC", BeginSN "000158" and
                                ' EndSN "000500".
                                StnMsg.Prefix = BeginPrefix
                                StnMsg.BeginSN = BeginNumber
                                StnMsg.EndSN = EndNumber
                                StnMsg.ErrCode = ErrorCode.NoError
                                ' On success the message is Nothing rather than an empty string.
                                StnMsg.ErrMsg = Nothing
                            End If
' The label sits inside the command's Using, so each GoTo keeps the error already set, skips the
' success assignments and still disposes the command. The event below is raised either way.
ExitPoint:
                        End Using
                    Catch ex As Exception
                        StnMsg.ErrCode = ErrorCode.DatabaseError
                        StnMsg.ErrMsg = ex.Message
                    End Try

                    ' Raised for success and failure alike, once the second connection opened.
                    RaiseEvent ClientTransactionReceived(SM, "SalesData")
                Else
                    StnMsg = New SalesDataReply(ErrorCode.DatabaseError, "Unable to connect to the database")
                End If
            End Using
        End If

        Return StnMsg
    End Function

    ''' <summary>
    ''' Returns the highest stored SerialNumber for this shop and sales order pair, converted with
    ''' CLng. A value CLng cannot convert, including the DBNull that MAX yields when no rows match,
    ''' lands in the Catch and returns False. A result of 0 or less is reported as 0, which tells
    ''' the caller to keep the business begin number.
    ''' </summary>
    Private Function GetNextSerialNumber(ByVal Conn As SqlConnection, _
                                         ByVal ShopOrder As String, _
                                         ByVal SalesOrder As String, _
                                         ByRef NextNumber As Long) As Boolean
        Dim ReturnValue As Boolean = False
        Dim SerialCounter As Long = 0

        Try
            AppLogger.LogMsg(LogLevel.Verbose, "GetNextSerialNumber: shop {0} sales {1}", ShopOrder, SalesOrder)

            Using SQLCmd As SqlCommand = Conn.CreateCommand
                SQLCmd.CommandText = "SELECT MAX(SerialNumber) FROM dbo.MidalorTagData " & _
                                     "WHERE (ShopOrderNbr = @ShopOrder) AND (SalesOrderNbr = @SalesOrderNbr)"
                SQLCmd.Parameters.Add(AsSqlParameter("@ShopOrder", ShopOrder, 50))
                SQLCmd.Parameters.Add(AsSqlParameter("@SalesOrderNbr", SalesOrder, 50))
                SerialCounter = CLng(SQLCmd.ExecuteScalar)

                ' Only a positive maximum becomes the starting point; zero and negative results
                ' are reported as 0.
                If SerialCounter > 0 Then
                    NextNumber = SerialCounter
                Else
                    NextNumber = 0
                End If
                ' True means the query and conversion succeeded, even when NextNumber ends up 0.
                ReturnValue = True
                AppLogger.LogMsg(LogLevel.Verbose, "GetNextSerialNumber: serial # count {0} next # {1}", _
                                 SerialCounter.ToString, NextNumber.ToString)
            End Using
        Catch ex As Exception
            ' NextNumber is not assigned on failure, so the caller's ByRef variable keeps whatever
            ' value it had before.
            ReturnValue = False
            AppLogger.LogMsg(LogLevel.Error, "GetNextSerialNumber failed: {0}", ex.ToString)
        End Try

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Splits a serial into a non-digit prefix and its trailing digits, then asks MIDALOR96A to
    ''' validate each part. Both validators always run, so a serial bad in both parts logs two
    ''' messages.
    ''' </summary>
    Private Function SerialParseNumberSegment(ByVal SerialNumber As String, _
                                              ByRef Prefix As String, _
                                              ByRef Number As String) As Boolean

        Prefix = String.Empty
        Number = String.Empty
        Dim Seg As Integer = 0

        ' The result starts True, and either failed validation sets it False.
        SerialParseNumberSegment = True

        ' Both groups can match empty, so the match always succeeds. Matching right to left makes
        ' group 2 the trailing digit run. For example, "ABC000100" gives group 2 at index 3, so
        ' Prefix is "ABC" and Number is "000100". "000100" gives Prefix "" and the whole string as
        ' Number. "AB12CD" ends in letters, so Prefix is the whole string and Number is "".
        Dim RexCompare As Match = Regex.Match(SerialNumber, "([^0-9]*)([0-9]*)", RegexOptions.RightToLeft)

        If RexCompare.Success Then
            Seg = RexCompare.Groups(2).Index - 1
            Prefix = SerialNumber.Substring(0, Seg + 1)
            Number = SerialNumber.Substring(Seg + 1)
        Else
            Prefix = ""
            Number = SerialNumber
        End If

        ' An invalid prefix is logged at Info level only; the False result is what stops
        ' GetSalesData.
        If Not MIDALOR96A.IsSerialPrefixValid(Prefix) Then
            SerialParseNumberSegment = False
            AppLogger.LogMsg(LogLevel.Info, "Serial prefix invalid <{0}> in <{1}>", _
                             Prefix, SerialNumber)
        End If

        If Not MIDALOR96A.IsSerialDigitsValid(Number) Then
            SerialParseNumberSegment = False
            AppLogger.LogMsg(LogLevel.Info, "Serial digits invalid <{0}> in <{1}>", _
                             Number, SerialNumber)
        End If

    End Function

    ''' <summary>
    ''' Gets the server side version of this transaction processor
    ''' </summary>
    ''' <returns>A version string</returns>
    Public Function GetVersion() As String Implements IGalaxyTrackData.GetVersion
        ' Reports the version of the host application's assembly, not of any client.
        Return My.Application.Info.Version.ToString
    End Function

    ''' <summary>
    ''' Sets the information about an individual GalaxyTrack station and the local Midalor reader
    ''' </summary>
    ''' <param name="UpTime">How long has this station been up?</param>
    ''' <param name="IsEnabled">Is this station enabled to process transactions?</param>
    ''' <param name="IsRunning">Is the process running in which the core core resides?</param>
    ''' <param name="ReaderOnLine">Is the local Midalor reader communicating, and ready to process transactions?</param>
    ''' <returns>A StationReply result that includes the execution status of this function.</returns>
    Public Function SetStationStatus(ByVal UpTime As System.TimeSpan, ByVal IsEnabled As Boolean, ByVal IsRunning As Boolean, ByVal ReaderOnLine As Boolean) As StationReply Implements IGalaxyTrackData.SetStationStatus
        ' Packs the separate arguments into a StationStatus so both service operations share one
        ' code path.
        Dim Status As New StationStatus(UpTime, IsEnabled, IsRunning, ReaderOnLine)

        Return SetStationStatus_v2(Status)
    End Function

    ''' <summary>
    ''' Raises ClientStatusUpdate only for a recognised station, and the reply mirrors the
    ''' StationMaster result. If the connection fails, the caller gets the initial Undefined reply,
    ''' still stamped with the current time.
    ''' </summary>
    Public Function SetStationStatus_v2(ByVal Status As StationStatus) As StationReply Implements IGalaxyTrackData.SetStationStatus_v2
        Dim sw = Stopwatch.StartNew
        Dim ClientIP As String = GetClientIP()
        Dim StnMsg As New StationReply(ErrorCode.Undefined, "stephen - nondefinitely undefined")
        Dim SM As StationMaster = Nothing

        Using SQLConn As SqlConnection = New SqlConnection(AppDataFolders.GetSqlConnectionString())
            If OpenConnection(SQLConn) Then
                SM = InitStation(SQLConn, ClientIP)

                ' The reply copies the lookup outcome, so an unknown IP is returned as an error
                ' without any status event.
                StnMsg = New StationReply(SM)

                If Not SM.IsError Then
                    RaiseEvent ClientStatusUpdate(SM, Status)
                End If
            End If
        End Using

        sw.Stop()

        '
        ' This call fires so often that there is no need to capture and return the time.
        '
        StnMsg.CurrentTime = DateTime.Now

        Return StnMsg

    End Function


    ''' <summary>
    ''' Sends the specified Midalor tag data into the database
    ''' </summary>
    ''' <param name="TagObs">the information about the tag to process</param>
    ''' <returns>A StationReply result that includes the execution status of this function.</returns>
    Public Function LogTagObservation(ByVal TagObs As RenleTro.GalaxyTrack.Midalor.TagObservation) As StationReply Implements IGalaxyTrackData.LogTagObservation
        ' Stamps the observation with the station name from dbo.StationMaster, replacing whatever
        ' name the client sent, and then inserts it. The transaction event fires before the
        ' insert, so subscribers see the observation even if the insert fails.
        Dim sw = Stopwatch.StartNew
        Dim ClientIP As String = GetClientIP()
        Dim TagObsMsg As New StationReply(ErrorCode.Undefined, "stephen - nondefinitely undefined")
        Dim SM As StationMaster = Nothing

        Using SQLConn As SqlConnection = New SqlConnection(AppDataFolders.GetSqlConnectionString())
            If OpenConnection(SQLConn) Then
                SM = InitStation(SQLConn, ClientIP)

                TagObsMsg = New StationReply(SM)

                If Not SM.IsError Then
                    ' Set before the insert so the StationName column takes the server-side name.
                    TagObs.StationName = SM.Name

                    RaiseEvent ClientTransactionReceived(SM, "TagObservation")

                    ' A False result covers both exceptions and an insert that affected a row
                    ' count other than one; the reply carries the same generic message for both.
                    If InsertMidalorTagRecord(SQLConn, TagObs) Then
                        TagObsMsg.ErrMsg = ""
                        TagObsMsg.ErrCode = RenleTro.GalaxyTrack.Midalor.ErrorCode.NoError
                    Else
                        TagObsMsg.ErrCode = RenleTro.GalaxyTrack.Midalor.ErrorCode.DatabaseError
                        TagObsMsg.ErrMsg = "GalaxyTrackData.LogTagObservation: error occurred"
                    End If
                End If
            End If
        End Using

        sw.Stop()

        ' Applied on every path, including the Undefined placeholder that is returned when the
        ' connection cannot open.
        TagObsMsg.CurrentTime = DateTime.Now

        Return TagObsMsg

    End Function

    ''' <summary>
    ''' Low level Tag insert command
    ''' </summary>
    ''' <returns><c>True</c> if the data was inserted, <c>False</c> if not.</returns>
    Private Function InsertMidalorTagRecord(ByVal Conn As SqlConnection, ByVal TagObs As TagObservation) As Boolean
        ' Chooses one of three parameter sets by tag type, checking MidalorTag first, so
        ' Midalor96ATag is ignored when both are present. Success means exactly one row was
        ' inserted. Exceptions are logged and return False rather than propagating to
        ' LogTagObservation.
        Dim ReturnValue As Boolean = False
        Dim ErrMsg As String = ""
        Try
            Using SQLCmd As SqlCommand = Conn.CreateCommand
                SQLCmd.CommandText = "INSERT INTO dbo.MidalorTagData " & _
                 "(ReadTime, EPCDataString, FilterValue, SignificantDigits, SerialNumberPrefix, SerialNumberDigits, SerialNumber, " & _
                 "StationName, ReaderId, AntennaNbr, ObservationType, ReadStatus, ErrorCode, ShopOrderNbr, " & _
                 "LotNbr, CustomerNbr) " & _
                 "VALUES (@ReadTime, @EPCData, @FilterValue, @SignificantDigits, @SerialNumberPrefix, @SerialNumberDigits, " & _
                 "@SerialNumber, @StationName, @ReaderId, @AntennaNbr, @ObsType, @ReadStatus, @ErrorCode, @ShopOrderNbr, " & _
                 "@LotNbr, @CustomerNbr)"

                SQLCmd.Parameters.Add(AsSqlParameter("@ReadTime", TagObs.Timestamp))
                SQLCmd.Parameters.Add(AsSqlParameter("@EPCData", TagObs.EPCData, 37))

                ' MidalorTag rows store no significant-digit count, and they use sizes 3 for the
                ' prefix and 9 for the serial.
                If TagObs.MidalorTag IsNot Nothing Then
                    SQLCmd.Parameters.Add(AsSqlParameter("@FilterValue", CUShort(TagObs.MidalorTag.FilterValue)))
                    SQLCmd.Parameters.AddWithValue("@SignificantDigits", DBNull.Value)
                    SQLCmd.Parameters.Add(AsSqlParameter("@SerialNumberPrefix", TagObs.MidalorTag.SerialNumberPrefix, 3))
                    SQLCmd.Parameters.Add(AsSqlParameter("@SerialNumberDigits", TagObs.MidalorTag.SerialNumberDigits))
                    SQLCmd.Parameters.Add(AsSqlParameter("@SerialNumber", TagObs.MidalorTag.SerialNumber, 9))
                ElseIf TagObs.Midalor96ATag IsNot Nothing Then
                    SQLCmd.Parameters.Add(AsSqlParameter("@FilterValue", CUShort(TagObs.Midalor96ATag.FilterValue)))
                    SQLCmd.Parameters.Add(AsSqlParameter("@SignificantDigits", CUShort(TagObs.Midalor96ATag.SignificantDigits)))
                    SQLCmd.Parameters.Add(AsSqlParameter("@SerialNumberPrefix", TagObs.Midalor96ATag.SerialNumberPrefix, 6))
                    SQLCmd.Parameters.Add(AsSqlParameter("@SerialNumberDigits", TagObs.Midalor96ATag.SerialNumberDigits))
                    SQLCmd.Parameters.Add(AsSqlParameter("@SerialNumber", TagObs.Midalor96ATag.SerialNumberUnformatted, 21))
                Else
                    SQLCmd.Parameters.AddWithValue("@FilterValue", DBNull.Value)
                    SQLCmd.Parameters.AddWithValue("@SignificantDigits", DBNull.Value)
                    SQLCmd.Parameters.AddWithValue("@SerialNumberPrefix", DBNull.Value)
                    SQLCmd.Parameters.AddWithValue("@SerialNumberDigits", DBNull.Value)
                    SQLCmd.Parameters.AddWithValue("@SerialNumber", DBNull.Value)
                End If

                SQLCmd.Parameters.Add(AsSqlParameter("@StationName", TagObs.StationName, 20))
                SQLCmd.Parameters.Add(AsSqlParameter("@ReaderId", TagObs.ReaderId))
                SQLCmd.Parameters.Add(AsSqlParameter("@AntennaNbr", TagObs.Antenna))
                SQLCmd.Parameters.Add(AsSqlParameter("@ObsType", TagObs.ObsTypeAsChar))
                ' The @ReadStatus column takes TagObs.ErrorCode, while the @ErrorCode column below
                ' takes TagObs.Code1.
                SQLCmd.Parameters.Add(AsSqlParameter("@ReadStatus", TagObs.ErrorCode))
                SQLCmd.Parameters.Add(AsSqlParameter("@ErrorCode", TagObs.Code1, 30, True))
                SQLCmd.Parameters.Add(AsSqlParameter("@ShopOrderNbr", TagObs.OrderNumber, 50, True))
                SQLCmd.Parameters.Add(AsSqlParameter("@LotNbr", TagObs.LotNumber, 50, True))
                SQLCmd.Parameters.Add(AsSqlParameter("@CustomerNbr", TagObs.CustomerNumber, 20, True))

                ' Any affected count other than 1, such as 0, is treated as a failure.
                ReturnValue = SQLCmd.ExecuteNonQuery = 1
            End Using

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "InsertMidalorTagRecord failed with Ex: {0}", ex)
        End Try

        If Not ReturnValue Then
            If ErrMsg Is Nothing Then
                ErrMsg = "GalaxyTrackData.InsertMidalorTagRecord: " & TagObs.ToString & ": failed"
            End If
        End If
        Return ReturnValue

    End Function

    ''' <summary>
    ''' Allows a Midalor reader to log in to the GalaxyTrack system to report bin quantities and to get the current status of workflows assigned to it
    ''' </summary>
    ''' <returns>A StationReply result that includes the execution status of this function.</returns>
    Public Function StationLogOn() As StationReply Implements IGalaxyTrackData.StationLogOn
        ' Raises ClientConnectionChanged with Not SM.IsError, so an unknown IP is announced as a
        ' station not logged on. If the database cannot open, no event is raised and the reply
        ' reports DatabaseError.
        Dim sw = Stopwatch.StartNew
        Dim StnMsg As New StationReply(ErrorCode.Undefined, "stephen - nondefinitely undefined")
        Dim ClientIP As String = GetClientIP()
        Dim SM As StationMaster = Nothing

        Using SQLConn As SqlConnection = New SqlConnection(AppDataFolders.GetSqlConnectionString())
            If OpenConnection(SQLConn) Then
                SM = InitStation(SQLConn, ClientIP)
                StnMsg = New StationReply(SM)
                ' JIC we are using this notification in the future...
                RaiseEvent ClientConnectionChanged(SM, Not SM.IsError)
            Else
                StnMsg = New StationReply(ErrorCode.DatabaseError, "Unable to connect to the database")
            End If
        End Using

        sw.Stop()

        StnMsg.CurrentTime = DateTime.Now

        Return StnMsg

    End Function

    ''' <summary>
    ''' Allows a Midalor reader to log of the GalaxyTrack system
    ''' </summary>
    ''' <returns>A StationReply result that includes the execution status of this function.</returns>
    Public Function StationLogOff() As StationReply Implements IGalaxyTrackData.StationLogOff
        ' Announces a disconnect with False whenever the database opens, even when the IP matched
        ' no station. If the database cannot open, no event is raised.
        Dim sw = Stopwatch.StartNew
        Dim ClientIP As String = GetClientIP()
        Dim StnMsg As New StationReply(ErrorCode.Undefined, "stephen - nondefinitely undefined")
        Dim SM As StationMaster = Nothing

        Using SQLConn As SqlConnection = New SqlConnection(AppDataFolders.GetSqlConnectionString())
            If OpenConnection(SQLConn) Then
                SM = InitStation(SQLConn, ClientIP)
                StnMsg = New StationReply(SM)
                ' JIC we are using this notification in the future...
                RaiseEvent ClientConnectionChanged(SM, False)
            Else
                StnMsg = New StationReply(ErrorCode.DatabaseError, "Unable to connect to the database")
            End If
        End Using

        sw.Stop()
        StnMsg.CurrentTime = DateTime.Now

        Return StnMsg

    End Function

    ''' <summary>
    ''' Fills out the local StationMaster class for this reader so we can send it any settings or messages that it needs
    ''' </summary>
    ''' <param name="Conn">The current (open) SQL Connection</param>
    ''' <param name="ClientAddress">The IP address of the calling reader</param>
    ''' <returns>A newly filled (or error filled) StationMaster class object</returns>
    ''' <remarks>Since we always call in through the tcp level, this will always receive the calling computer's client IP address</remarks>
    Private Function InitStation(ByVal Conn As SqlConnection, ByVal ClientAddress As String) As StationMaster
        ' Has three outcomes. If a row matches, a populated StationMaster is returned. If no row
        ' matches the IP exactly, the result carries InvalidArgument. If the query throws, the
        ' UnknownComputer instance created here is returned unchanged. When several rows share an
        ' IP, only the first one the reader returns is used.
        Dim SM As New StationMaster(ErrorCode.UnknownComputer, "stephen - nondefinitely undefined")
        Try
            Using SQLCmdGetStnInfo As SqlClient.SqlCommand = Conn.CreateCommand
                SQLCmdGetStnInfo.CommandText = "SELECT Name, Description, IPAddress, StationAlias " & _
                                               "FROM dbo.StationMaster WHERE (IPAddress = @ClientAddress)"
                SQLCmdGetStnInfo.Parameters.AddWithValue("@ClientAddress", ClientAddress)
                Using SQLRdr As SqlClient.SqlDataReader = SQLCmdGetStnInfo.ExecuteReader
                    If SQLRdr.Read Then
                        SM = New StationMaster
                        SM.Name = GetStringValue(SQLRdr("Name"), "", True)
                        SM.Description = GetStringValue(SQLRdr("Description"), "", True)
                        SM.IPAddress = GetStringValue(SQLRdr("IPAddress"), "", True)
                        SM.StationAlias = GetStringValue(SQLRdr("StationAlias"), "", True)
                    Else
                        SM = New StationMaster(ErrorCode.InvalidArgument, "Unable to find client in StationMaster " & ClientAddress & " IP address")
                    End If
                End Using

            End Using
        Catch ex As Exception
            ' Exceptions are logged as warnings and turned into the UnknownComputer result, so
            ' callers see a StationMaster error instead of an exception.
            AppLogger.LogMsg(LogLevel.Warning, "A <InitStation> exception occurred: {0}", ex)
        End Try
        Return SM
    End Function

    ''' <summary>
    ''' Loads every station ordered by Name. A new list is always assigned, so the caller never gets
    ''' Nothing. False means the connection failed, in which case the list is empty, or the reader
    ''' threw, in which case the list may hold the rows read before the exception.
    ''' </summary>
    Friend Shared Function TryLoadStations(ByRef StnMastList As List(Of StationMaster)) As Boolean
        Dim ReturnValue As Boolean = False

        StnMastList = New List(Of StationMaster)

        Using SQLConn As SqlConnection = New SqlConnection(AppDataFolders.GetSqlConnectionString())
            If OpenConnection(SQLConn) Then
                Try
                    Using CmdStnDemographics As New SqlCommand("SELECT Name, Description, IPAddress, StationAlias " & _
                                                               "FROM dbo.StationMaster ORDER BY Name", SQLConn)
                        Using RdrStnDemographics As SqlDataReader = CmdStnDemographics.ExecuteReader
                            While RdrStnDemographics.Read
                                Dim SM As New StationMaster
                                SM.Name = GetStringValue(RdrStnDemographics("Name"))
                                SM.Description = GetStringValue(RdrStnDemographics("Description"), "", True)
                                SM.IPAddress = GetStringValue(RdrStnDemographics("IPAddress"))
                                SM.StationAlias = GetStringValue(RdrStnDemographics("StationAlias"))
                                StnMastList.Add(SM)
                            End While
                            ' Set only after the reader has been read to the end.
                            ReturnValue = True
                        End Using
                    End Using
                Catch ex As Exception
                    ReturnValue = False
                    AppLogger.LogMsg(LogLevel.Warning, "GetAllStationMasters failed: {0}", ex.Message)
                End Try
            End If

        End Using

        Return ReturnValue

    End Function

    ''' <summary>
    ''' Returns a Boolean boxed in Object. Going through OpenConnection also updates the shared
    ''' status and may raise DBConnectionStateChange.
    ''' </summary>
    Friend Function TestDatabaseConnection() As Object
        Dim SQLGood As Boolean = False

        Using SQLConn As SqlConnection = New SqlConnection(AppDataFolders.GetSqlConnectionString())
            SQLGood = OpenConnection(SQLConn)
        End Using

        Return SQLGood

    End Function

    Private Shared Sub SetSQLState(ByVal IsOpen As Boolean, ByVal Msg As String)

        ' The message is written before the lock and on every call, so it updates even when IsOpen
        ' does not change.
        _SQL.ErrMsg = Msg

        ' The event fires only on a transition, so repeated failures do not flood subscribers.
        ' Requests on other threads set the status too, so the check and the change are locked.
        SyncLock _SQL
            If _SQL.IsOpen <> IsOpen Then
                _SQL.IsOpen = IsOpen
                RaiseEvent DBConnectionStateChange(_SQL)
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Follows the same pattern as SetSQLState, using the status object that OpenConnection routes
    ''' to the configured Midalor data source.
    ''' </summary>
    Private Shared Sub SetMidalorState(ByVal IsOpen As Boolean, ByVal Msg As String)

        ' Written on every call, outside the lock, like the SQL status message.
        _MidalorDB.ErrMsg = Msg

        SyncLock _MidalorDB
            If _MidalorDB.IsOpen <> IsOpen Then
                _MidalorDB.IsOpen = IsOpen
                RaiseEvent DBConnectionStateChange(_MidalorDB)
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Opens the connection and records the outcome in whichever shared status matches the
    ''' connection's DataSource. On success Msg is left as passed, which is empty when the optional
    ''' argument is omitted, so a later success clears the stored error message.
    ''' </summary>
    Friend Shared Function OpenConnection(ByVal Conn As SqlConnection, Optional ByRef Msg As String = "") As Boolean
        Dim ReturnValue As Boolean = False

        Try
            Conn.Open()
            ReturnValue = Conn.State = ConnectionState.Open

        Catch ex As Exception
            ReturnValue = False
            Msg = ex.Message
            AppLogger.LogMsg(LogLevel.Warning, "CheckSQLConnection failed: {0}", ex.Message)
        End Try

        ' Compares strings. A DataSource that matches neither configured name updates no status,
        ' and if both settings hold the same value, only the first Case runs.
        Select Case Conn.DataSource
            Case App.Configuration.SQLDataSource
                SetSQLState(ReturnValue, Msg)

            Case App.Configuration.MidalorDataSource
                SetMidalorState(ReturnValue, Msg)
        End Select

        Return ReturnValue

    End Function

    ''' <summary>
    ''' Extracts the prefered value from the client connection information.
    ''' </summary>
    ''' <returns>A string, containing an IP address, hostname or other identifier</returns>
    Private Function GetClientIP() As String
        ' Reads the caller's endpoint from the current WCF operation context, so it works only on
        ' a service request thread. InitStation compares the returned Address with
        ' StationMaster.IPAddress exactly.
        Dim ClientInfo As RemoteEndpointMessageProperty = TryCast(OperationContext.Current.IncomingMessageProperties(RemoteEndpointMessageProperty.Name), RemoteEndpointMessageProperty)

        Return ClientInfo.Address
    End Function

End Class

End Namespace
