' Calls into the cache backend through CacheFunction and turns the replies into strings or result
' models. Each method opens its own connection with the session and terminal IDs and gets a server
' class from Factory.Static or a result set from Factory.ResultSet. It passes arguments directly
' or packed in a Syslist, maps each reply by field position, then disconnects and releases every
' server object it created in Finally. No state is kept between calls. String methods report
' failure only by logging and returning an empty string; model methods also fill MessageInfo with
' an error handle and message.
Partial Public Class CommonModel

  ''' <summary>
  ''' Makes a late-bound call to GetTargetPostCode on the Mst.Post class and returns its ToString. A
  ''' failed connection or any exception gives an empty string. A Nothing reply also gives an empty
  ''' string, because ToString on it throws and the Catch handles it.
  ''' </summary>
  Public Function GetTargetPostCode(ByVal piSessionId As String, piModuleName As String, ByVal piTerminalId As String, piPostIdClass As Integer, piBaseDate As Integer) As String
    Dim wkResult As String
    Dim wkCacheFunction As CacheFunction
    Dim wkLog As LogFileFunction
    wkResult = String.Empty
    wkLog = New LogFileFunction
    wkCacheFunction = New CacheFunction
    Const NS_NAME As String = "Mst.Post"
    Const MODULE_NAME As String = "GetTargetPostCode"
    Dim objPost As Object
    objPost = Nothing
    Try
      ' Exit Try still runs the Finally block, so DisConnectCache is called even when the
      ' connection was never made.
      If wkCacheFunction.ConnectCache(piSessionId, piTerminalId) = False Then
        wkLog.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", MODULE_NAME, "接続エラー")
        Exit Try
      End If
      objPost = wkCacheFunction.Factory.Static(NS_NAME)

      wkResult = objPost.GetTargetPostCode(piSessionId, piModuleName, piPostIdClass, piBaseDate).ToString
    Catch ex As Exception
      wkLog.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", MODULE_NAME, ex.Message & ex.ToString)
    Finally
      wkCacheFunction.DisConnectCache(piTerminalId)
      ' objPost stays Nothing when the connection fails, so this check avoids releasing an object
      ' that was never obtained.
      If objPost Is Nothing = False Then
        wkCacheFunction.ReleaseObject(objPost)
      End If
      wkLog = Nothing
      wkCacheFunction = Nothing
    End Try
    Return wkResult
  End Function

  ''' <summary>
  ''' 患者の保険情報パターン一覧取得
  ''' </summary>
  ''' <param name="piSessionId"></param>
  ''' <param name="piModuleName"></param>
  ''' <param name="piTerminalId">端末ID</param>
  ''' <param name="piPatientId">患者ID</param>
  ''' <param name="piBaseDate">基準日</param>
  ''' <param name="piAdmitClass"></param>
  ''' <param name="piDepartmentCode"></param>
  ''' <param name="piNameMergeFlg"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function GetInsurancePattern(ByVal piSessionId As String, ByVal piModuleName As String, ByVal piTerminalId As String,
                             piPatientId As String, piBaseDate As String, piAdmitClass As String, piDepartmentCode As String, Optional ByVal piNameMergeFlg As String = "0") As InsurancePatternListModel

    ' The model is created before the Try so that a model is always returned: with an empty list
    ' and connection error info on connect failure, or with ERROR99 on an exception.
    Dim wkResultModel As InsurancePatternListModel = New InsurancePatternListModel
    Dim wkInsurancePatternInfoModel As InsurancePatternInfoModel
    Dim wkMessageFunction As MessageFunction
    Dim wkLog As LogFileFunction = New LogFileFunction
    Dim wkCache As CacheFunction = New CacheFunction
    Dim wkSysList As CacheActiveX.Syslist = Nothing
    Dim wkResult As CacheActiveX.ResultSet = Nothing
    Dim wkRecord() As String

    Try
      If wkCache.ConnectCache(piSessionId, piTerminalId) = False Then
        wkLog.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetInsurancePattern", "接続エラー")
        wkResultModel.MessageInfo.ErrorHandle = wkCache.ErrorHandle
        wkResultModel.MessageInfo.ErrMsgInfo = wkCache.ErrorMessageInfo
        Exit Try
      End If

      '引数のデータをリストに変換
      wkSysList = New CacheActiveX.Syslist

      ' The server reads these by position, so the order must be: patient, base date, admit class,
      ' department, name-merge flag. The flag defaults to "0".
      wkSysList.Add(piPatientId)
      wkSysList.Add(piBaseDate)
      wkSysList.Add(piAdmitClass)
      wkSysList.Add(piDepartmentCode)
      wkSysList.Add(piNameMergeFlg)

      ' Execute here takes no row-count argument, unlike the Mst.Insurance call in
      ' GetInsuranceMaster.
      wkResult = wkCache.Factory.ResultSet("Pp.Insurance", "GetInsurancePattern")
      wkResult.Execute(piSessionId, piModuleName, wkSysList)

      '取得データを結果クラスに設定 
      Do While wkResult.Next
        ' Column 1 holds one tab-joined record, for example "01<TAB>Name", which gives pattern
        ' number "01" and name "Name". A record without a tab has a single field, so wkRecord(1)
        ' throws. The Catch then returns ERROR99 together with the rows already added.
        wkRecord = wkResult.GetData(1).ToString.Split(vbTab)
        wkInsurancePatternInfoModel = New InsurancePatternInfoModel()

        With wkInsurancePatternInfoModel
          .InsurancePatternNo = wkRecord(0)
          .InsurancePatternName = wkRecord(1)
        End With

        wkResultModel.InsurancePatternInfo.Add(wkInsurancePatternInfoModel)
      Loop

      ' Close is reached only on the success path. After an exception the result set is only
      ' released in Finally.
      wkResult.Close()
    Catch ex As Exception
      wkLog.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetInsurancePattern", ex.Message & ex.ToString)
      ' Catch runs before the Finally disconnect, so the message lookup is built on the same
      ' CacheFunction instance.
      wkMessageFunction = New MessageFunction(wkCache)
      wkMessageFunction.GetMessage(piSessionId, piTerminalId, "WebFunction",
                                 ERROR99,
                                 ex.Message & ex.ToString)
      wkResultModel.MessageInfo.ErrorHandle = ERROR99
      wkResultModel.MessageInfo.ErrMsgInfo = wkMessageFunction.MessageInfo

    Finally
      wkCache.DisConnectCache(piTerminalId)
      If wkResult Is Nothing = False Then wkCache.ReleaseObject(wkResult)
      If wkSysList Is Nothing = False Then wkCache.ReleaseObject(wkSysList)
      wkLog = Nothing
      wkCache = Nothing
    End Try

    Return wkResultModel
  End Function

  ''' <summary>
  ''' マスタ保険一覧の取得
  ''' </summary>
  ''' <param name="piSessionId"></param>
  ''' <param name="piModuleName"></param>
  ''' <param name="piTerminalId">端末ID</param>
  ''' <param name="piStampFlg">記名消し除外</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function GetInsuranceMaster(ByVal piSessionId As String, ByVal piModuleName As String, ByVal piTerminalId As String, piStampFlg As Integer) As InsuranceMasterListModel

    ' Same pattern as GetInsurancePattern, but reads the insurance master through the
    ' Mst.Insurance result set. Each returned row is counted in ItemCount.
    Dim wkResultModel As InsuranceMasterListModel = New InsuranceMasterListModel
    Dim wkInsuranceMasterInfoModel As InsuranceMasterInfoModel
    Dim wkMessageFunction As MessageFunction
    Dim wkLog As LogFileFunction = New LogFileFunction
    Dim wkCache As CacheFunction = New CacheFunction
    Dim wkSysList As CacheActiveX.Syslist = Nothing
    Dim wkResult As CacheActiveX.ResultSet = Nothing
    Dim wkRecord() As String

    Try
      If wkCache.ConnectCache(piSessionId, piTerminalId) = False Then
        wkLog.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetInsuranceMaster", "接続エラー")
        wkResultModel.MessageInfo.ErrorHandle = wkCache.ErrorHandle
        wkResultModel.MessageInfo.ErrMsgInfo = wkCache.ErrorMessageInfo
        Exit Try
      End If

      wkSysList = New CacheActiveX.Syslist

      ' The integer flag is sent as its string form, for example 1 becomes "1".
      wkSysList.Add(piStampFlg.ToString)

      wkResult = wkCache.Factory.ResultSet("Mst.Insurance", "GetMstInsurance")
      ' The extra argument 1 sits between the module name and the argument list, which differs
      ' from the other ResultSet call in this class.
      wkResult.Execute(piSessionId, piModuleName, 1, wkSysList)

      '取得データを結果クラスに設定 
      Do While wkResult.Next
        wkRecord = wkResult.GetData(1).ToString.Split(vbTab)
        ' A row whose second field is "NextDataExist" is a marker, not data, and is skipped. Field
        ' 0 is never mapped.
        If (wkRecord(1) = "NextDataExist") Then
        Else
          wkInsuranceMasterInfoModel = New InsuranceMasterInfoModel()
          With wkInsuranceMasterInfoModel
            ' Code and name come from fields 1 and 2. For "x<TAB>123<TAB>Name" the code is "123"
            ' and the name is "Name". A row with fewer than three fields throws and ends in
            ' ERROR99.
            .InsuranceCode = wkRecord(1)
            .InsuranceName = wkRecord(2)
          End With
          ' ItemCount goes up only for rows added to the list, so on success it equals
          ' InsuranceMasterInfo.Count.
          wkResultModel.ItemCount += 1
          wkResultModel.InsuranceMasterInfo.Add(wkInsuranceMasterInfoModel)
        End If
      Loop

      wkResult.Close()
    Catch ex As Exception
      wkLog.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetInsuranceMaster", ex.Message & ex.ToString)
      wkMessageFunction = New MessageFunction(wkCache)
      wkMessageFunction.GetMessage(piSessionId, piTerminalId, "WebFunction",
                                 ERROR99,
                                 ex.Message & ex.ToString)
      wkResultModel.MessageInfo.ErrorHandle = ERROR99
      wkResultModel.MessageInfo.ErrMsgInfo = wkMessageFunction.MessageInfo

    Finally
      wkCache.DisConnectCache(piTerminalId)
      If wkResult Is Nothing = False Then wkCache.ReleaseObject(wkResult)
      If wkSysList Is Nothing = False Then wkCache.ReleaseObject(wkSysList)
      wkLog = Nothing
      wkCache = Nothing
    End Try

    Return wkResultModel
  End Function

  ''' <summary>
  ''' Reads the problem display numbers for a document and a display flag from Ns.ProblemListInfo.
  ''' Unlike the other methods, it writes no log when the connection fails; it only copies the
  ''' connection error info.
  ''' </summary>
  Public Function GetProblemNoListForDocument(piSessionId As String, piModuleName As String, piTerminalId As String, piUserId As String, piPatientId As String, piDocumentNo As String, piDocumentNameId As String) As ProblemDispNoListModel
    Dim wkResultModel As ProblemDispNoListModel = New ProblemDispNoListModel
    Dim wkLog As New LogFileFunction
    Dim wkCache As New CacheFunction
    Dim wkSysList As CacheActiveX.Syslist = Nothing
    Dim wkResultList As CacheActiveX.Syslist = Nothing
    Dim wkRecord() As String
    Dim wkProblemDispNoModel As ProblemDispNoModel
    Dim objProblem As Object = Nothing
    Dim wkDispNo As String
    Dim wkMessageFunction As MessageFunction

    Try
      If wkCache.ConnectCache(piSessionId, piTerminalId) = False Then
        With wkResultModel.MessageInfo
          .ErrorHandle = wkCache.ErrorHandle
          .ErrMsgInfo = wkCache.ErrorMessageInfo
        End With
        Exit Try
      End If

      wkSysList = New CacheActiveX.Syslist

      ' The server method takes only this list, so session, module and terminal are packed into it
      ' ahead of the user, patient, document number and document name ID, in that fixed order.
      wkSysList.Add(piSessionId)
      wkSysList.Add(piModuleName)
      wkSysList.Add(piTerminalId)
      wkSysList.Add(piUserId)
      wkSysList.Add(piPatientId)
      wkSysList.Add(piDocumentNo)
      wkSysList.Add(piDocumentNameId)

      objProblem = wkCache.Factory.Static("Ns.ProblemListInfo")

      wkResultList = objProblem.GetProblemNoListForDocument(wkSysList)

      ' The returned Syslist is indexed from 1 to Count. An empty list skips the loop and leaves
      ' ProblemDispNoList empty.
      For i As Integer = 1 To wkResultList.Count
        wkDispNo = wkResultList.Item(i)
        wkRecord = wkDispNo.Split(vbTab)
        wkProblemDispNoModel = New ProblemDispNoModel
        wkProblemDispNoModel.ProblemDispNo = wkRecord(0)
        ' The key joins fields 1 and 2 with a comma. "3<TAB>A<TAB>B<TAB>1" gives DispNo "3", key
        ' "A,B" and DispType "1". Every entry needs at least four fields or the Catch returns
        ' ERROR99.
        wkProblemDispNoModel.ProblemDispNoKey = wkRecord(1) + "," + wkRecord(2)
        wkProblemDispNoModel.DispType = wkRecord(3)
        wkResultModel.ProblemDispNoList.Add(wkProblemDispNoModel)
        wkProblemDispNoModel = Nothing
      Next

      ' The same argument list is reused for the flag query, so it must stay unchanged after the
      ' first call.
      wkResultModel.ProblemDispNoListDispFlg = objProblem.GetProblemNoListFlgForDocument(wkSysList)

    Catch ex As Exception
      wkLog.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetProblemNoListForDocument", ex.ToString)
      wkMessageFunction = New MessageFunction(wkCache)
      ' The message lookup uses the "Common" category here, where the other methods use
      ' "WebFunction".
      wkMessageFunction.GetMessage(piSessionId, piTerminalId, "Common", ERROR99, ex.ToString)
      wkResultModel.MessageInfo.ErrorHandle = ERROR99
      wkResultModel.MessageInfo.ErrMsgInfo = wkMessageFunction.MessageInfo
      wkMessageFunction = Nothing
    Finally
      wkCache.DisConnectCache(piTerminalId)
      If objProblem Is Nothing = False Then
        wkCache.ReleaseObject(objProblem)
      End If
      If wkSysList Is Nothing = False Then
        wkCache.ReleaseObject(wkSysList)
      End If
      If wkResultList Is Nothing = False Then
        wkCache.ReleaseObject(wkResultList)
      End If
      wkLog = Nothing
      wkCache = Nothing
    End Try
    Return wkResultModel
  End Function

#Region "保険者番号"
  ''' <summary>
  ''' 保険者番号のマスタ名称を取得します。
  ''' </summary>
  ''' <param name="piSessionId">セッションID</param>
  ''' <param name="piModuleName">Module名</param>
  ''' <param name="piTerminalId">ターミナルID</param>
  ''' <param name="piLicenseCode">第1回で取得した保険者番号</param>
  ''' <param name="piBaseDate"></param>
  ''' <returns>保険者番号のマスタ名称</returns>
  ''' <remarks>第1回で取得した保険者番号のマスタ名称を取得します。</remarks>
  Public Function GetSmCreatorLicenseName(ByVal piSessionId As String, ByVal piModuleName As String, ByVal piTerminalId As String, piLicenseCode As String, piBaseDate As String) As String
    ' Returns the master name for a license code through Mst.SmCreatorLicense.GetItemName.
    ' Failures are logged and give an empty string.
    Dim wkResult As String
    Dim wkCacheFunction As CacheFunction
    Dim wkLog As LogFileFunction
    wkResult = String.Empty
    wkLog = New LogFileFunction
    wkCacheFunction = New CacheFunction
    Dim objSmCreatorLicense As Object = Nothing
    Dim wkSysList As CacheActiveX.Syslist = Nothing
    Dim wkBaseDate As Integer

    Try
      If wkCacheFunction.ConnectCache(piSessionId, piTerminalId) = False Then
        wkLog.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetPostName", "接続エラー")
        Exit Try

      End If

      ' An empty or non-numeric base date becomes 0, for example "123" gives 123 and "abc" gives
      ' 0. A Nothing base date throws on Length and is caught by the outer handler.
      wkBaseDate = 0
      If piBaseDate.Length <> 0 Then
        Try
          wkBaseDate = CInt(piBaseDate)
        Catch ex As Exception
          wkBaseDate = 0
        End Try
      End If

      ' An empty list is passed as the last argument to GetItemName and released in Finally
      ' together with the server class.
      wkSysList = New CacheActiveX.Syslist

      objSmCreatorLicense = wkCacheFunction.Factory.Static("Mst.SmCreatorLicense")
      wkResult = objSmCreatorLicense.GetItemName(piSessionId, piModuleName, piLicenseCode, wkBaseDate, wkSysList)

    Catch ex As Exception
      wkLog.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetPostName", ex.Message & ex.ToString)
    Finally
      wkCacheFunction.DisConnectCache(piTerminalId)
      If objSmCreatorLicense Is Nothing = False Then
        wkCacheFunction.ReleaseObject(objSmCreatorLicense)
      End If
      If wkSysList Is Nothing = False Then
        wkCacheFunction.ReleaseObject(wkSysList)
      End If
      wkLog = Nothing
      wkCacheFunction = Nothing
    End Try
    Return wkResult
  End Function

  ''' <summary>
  ''' Same steps as GetSmCreatorLicenseName, including the base-date parsing, but it looks the code
  ''' up in Mst.RightGroup. The same log labels and variable names are reused.
  ''' </summary>
  Public Function GetRightGroupName(ByVal piSessionId As String, ByVal piModuleName As String, ByVal piTerminalId As String, piRightGroupCode As String, piBaseDate As String) As String
    Dim wkResult As String
    Dim wkCacheFunction As CacheFunction
    Dim wkLog As LogFileFunction
    wkResult = String.Empty
    wkLog = New LogFileFunction
    wkCacheFunction = New CacheFunction
    Dim objSmCreatorLicense As Object = Nothing
    Dim wkSysList As CacheActiveX.Syslist = Nothing
    Dim wkBaseDate As Integer

    Try
      If wkCacheFunction.ConnectCache(piSessionId, piTerminalId) = False Then
        wkLog.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetPostName", "接続エラー")
        Exit Try

      End If

      wkBaseDate = 0
      If piBaseDate.Length <> 0 Then
        Try
          wkBaseDate = CInt(piBaseDate)
        Catch ex As Exception
          wkBaseDate = 0
        End Try
      End If

      wkSysList = New CacheActiveX.Syslist

      ' Only the class name differs from the license lookup; the GetItemName arguments are
      ' identical.
      objSmCreatorLicense = wkCacheFunction.Factory.Static("Mst.RightGroup")
      wkResult = objSmCreatorLicense.GetItemName(piSessionId, piModuleName, piRightGroupCode, wkBaseDate, wkSysList)

    Catch ex As Exception
      wkLog.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetPostName", ex.Message & ex.ToString)
    Finally
      wkCacheFunction.DisConnectCache(piTerminalId)
      If objSmCreatorLicense Is Nothing = False Then
        wkCacheFunction.ReleaseObject(objSmCreatorLicense)
      End If
      If wkSysList Is Nothing = False Then
        wkCacheFunction.ReleaseObject(wkSysList)
      End If
      wkLog = Nothing
      wkCacheFunction = Nothing
    End Try
    Return wkResult
  End Function
#End Region

#Region "診療部署権限"
  ''' <summary>
  ''' Checks a staff member's right for a department through Sm.Staff. Result holds the server
  ''' value, and MessageInfo carries ERROR16 when that value is not 1.
  ''' </summary>
  Public Function GetDepartmentRight(ByVal piSessionId As String, ByVal piModuleName As String, ByVal piTerminalId As String, piStaffId As String, piDepartmentCode As String, piBaseDate As String) As ResultModel
    Dim wkResultModel As New ResultModel
    Dim wkLog As New LogFileFunction
    Dim wkCache As New CacheFunction
    Dim objStaff As Object = Nothing
    Dim wkBaseDate As String
    Dim wkSysList As CacheActiveX.Syslist = Nothing

    Try
      ' On this path the connection's error handle and message are returned, and Result keeps its
      ' default.
      If wkCache.ConnectCache(piSessionId, piTerminalId) = False Then
        wkLog.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetDepartmentRight", "接続エラー")
        wkResultModel.MessageInfo.ErrorHandle = wkCache.ErrorHandle
        wkResultModel.MessageInfo.ErrMsgInfo = wkCache.ErrorMessageInfo
        Exit Try
      End If

      wkBaseDate = ""
      ' Only an 8-character base date is forwarded, with no further check of its content. Any
      ' other length sends an empty string. A Nothing value throws here and ends in ERROR99.
      If piBaseDate.Length = 8 Then
        wkBaseDate = piBaseDate
      Else
        wkBaseDate = ""
      End If

      wkSysList = New CacheActiveX.Syslist

      wkSysList.Add(piStaffId)
      wkSysList.Add(piDepartmentCode)
      wkSysList.Add(wkBaseDate)

      objStaff = wkCache.Factory.Static("Sm.Staff")
      With wkResultModel
        .Result = objStaff.GetDepartmentRight(piSessionId, piModuleName, wkSysList)
        ' Result is compared as a number. 1 means allowed; anything else, such as 0, sets ERROR16
        ' but keeps Result. A non-numeric Result makes CDbl throw, which gives ERROR99 while
        ' Result keeps the server value.
        If CDbl(wkResultModel.Result) <> 1 Then
          Dim wkMessageFunction As MessageFunction
          wkMessageFunction = New MessageFunction(wkCache)
          wkMessageFunction.GetMessage(piSessionId, piTerminalId, "WebFunction",
                                   ERROR16, "")
          .MessageInfo.ErrMsgInfo = wkMessageFunction.MessageInfo
          .MessageInfo.ErrorHandle = ERROR16
        End If
      End With

    Catch ex As Exception
      ' On an exception the error handle is set before the message lookup. If GetMessage itself
      ' throws, the handle is already ERROR99 when the exception leaves the method.
      wkLog.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetDepartmentRight", ex.Message & ex.ToString)
      With wkResultModel
        .MessageInfo.ErrorHandle = ERROR99
        Dim wkMessageFunction As MessageFunction
        wkMessageFunction = New MessageFunction(wkCache)
        wkMessageFunction.GetMessage(piSessionId, piTerminalId, "WebFunction",
                                     ERROR99, ex.Message & ex.ToString)
        .MessageInfo.ErrMsgInfo = wkMessageFunction.MessageInfo
      End With
    Finally
      ' The connection is closed first, then the argument list and the staff class are released,
      ' each only if it was created.
      wkCache.DisConnectCache(piTerminalId)
      If wkSysList Is Nothing = False Then
        wkCache.ReleaseObject(wkSysList)
      End If
      If objStaff Is Nothing = False Then
        wkCache.ReleaseObject(objStaff)
      End If
      wkLog = Nothing
      wkCache = Nothing
    End Try

    Return wkResultModel
  End Function
#End Region

End Class
