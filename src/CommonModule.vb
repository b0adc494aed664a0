' Shared constants and two helpers for the web views. Most of the module is fixed codes: device
' kinds, admission and location classes, zero-padded order-type strings, order sub-types, post
' classes and overview screen keys. GetStatusColor decrypts the caller's query string to recover a
' terminal and session id, or makes a time-stamped placeholder pair when none is found. It then
' reads the status-colour setting through CommonModel and turns it into a relative stylesheet
' path, logging an error and returning an empty string when the setting is missing. GetProcessID
' fetches a named static object from a CacheFunction factory and returns that object's process id.
Imports System.Web.Mvc

Module CommonModule
    ''' <summary>
    ''' File name of the shared profile; only the name is held here, so where it is looked up
    ''' depends on the code that opens it.
    ''' </summary>
    Public Const COMMON_PROFILE As String = "WebCommon.xml"             ' プロファイル

    ' デバイス情報
    Public Const DEVICE_WIN = 1           ' WIN
    ''' <summary>
    ''' Device codes run 1 to 6; tablet and smartphone each have a separate iOS code, so checks for
    ''' "any tablet" must test both 3 and 5.
    ''' </summary>
    Public Const DEVICE_MAC = 2           ' MAC
    Public Const DEVICE_TABLET = 3        ' APP_TABLET
    Public Const DEVICE_SMARTPHONE = 4    ' APP_SMARTPHONE
    Public Const DEVICE_IOS_TABLET = 5    ' APP_TABLET
    Public Const DEVICE_IOS_SMARTPHONE = 6    ' APP_SMARTPHONE

    ' Staffタグ
    Public Const STAFFTAG_FULLNAME = "FullName"
    Public Const STAFFTAG_PASSWORD = "PassWord"
    Public Const MSG_LOCK = 11
    ' メッセージマスタ(WebFunction)のエラーID
    Public Const ERROR16 = 16             ' 権限なし
    ''' <summary>
    ''' Error IDs are keys into the message master, not exception codes; 99 is the catch-all for
    ''' exceptions.
    ''' </summary>
    Public Const ERROR99 = 99             ' 例外

    ' 入退区分
    Public Const ADMIT_IN = 1
    Public Const ADMIT_OUT = 2
    ''' <summary>
    ''' ADMIT_INOUT (3) is its own value, not a bit combination of 1 and 2, so compare it for
    ''' equality and never mask it.
    ''' </summary>
    Public Const ADMIT_INOUT = 3

    ' 入院区分
    Public Const INSIDEHOUSE = 0        ' 院内
    Public Const OUTSIDEHOUSE = 1       ' 院外
    Public Const INOUTSIDEHOUSE = 2     ' 入外
    Public Const DIFFERENTIATION = 3    ' 判別中
    Public Const BRINGINGDRUG = 4       ' 持込
    ''' <summary>
    ''' Inpatient classes start at 0, so an uninitialised Integer reads as INSIDEHOUSE rather than
    ''' as "unset".
    ''' </summary>
    Public Const OTHERSIDEHOUSE = 5     ' 他院

    ' リスト選択区分
    Public Const LIST_SELECT_SINGLE = 0
    Public Const LIST_SELECT_MULTI = 1

    ' PDF区分
    Public Const PRINT_OUTHOSPITALPRESCRIPTION = 1  ' 院外処方せん


    ' オーダー区分
    Public Const ORDERTYPE_RESERVEOUT As String = "010"          ' 予約外来
    ''' <summary>
    ''' Order types are three-character strings with leading zeros, so compare them as text;
    ''' converting to a number would make "010" and "10" match and lose the padding.
    ''' </summary>
    Public Const ORDERTYPE_INSTRUCTION As String = "011"         ' 指示
    Public Const ORDERTYPE_MEALGUIDANCE As String = "012"        ' 食事指導
    Public Const ORDERTYPE_PRESCRIPTIONGUIDANCE As String = "013"    ' 処方指導
    Public Const ORDERTYPE_HOMEMEDICAL As String = "014"         ' 訪問診療

    ''' <summary>
    ''' Within a family the middle digit groups related orders, e.g. "020" to "022" are all
    ''' prescription variants and "030" to "034" injection variants.
    ''' </summary>
    Public Const ORDERTYPE_PRESCRIPTION As String = "020"        ' 処方
    Public Const ORDERTYPE_NARCOTICPRESCRIPTION As String = "021"        ' 麻薬処方
    Public Const ORDERTYPE_ANTITUMORPRESCRIPTION As String = "022"        ' 抗腫瘍性処方

    Public Const ORDERTYPE_INJECTION As String = "030"           ' 注射
    Public Const ORDERTYPE_NARCOTICINJECTION As String = "031"       ' 麻薬注射
    Public Const ORDERTYPE_ANESTHETICINJECTION As String = "032"     ' 麻酔注射
    Public Const ORDERTYPE_SELFINJECTION As String = "033"       ' 自己注射
    Public Const ORDERTYPE_LAXITYINJECTION As String = "034"        ' 弛緩注射

    Public Const ORDERTYPE_EQUIPMENT As String = "040"           ' 器材等
    Public Const ORDERTYPE_TREATEMENT As String = "041"          ' 処置
    Public Const ORDERTYPE_TRANSFUSION As String = "042"         ' 輸血
    Public Const ORDERTYPE_TRANSFUSIONTEST As String = "043"         ' 輸血検査
    Public Const ORDERTYPE_CROSSMATCH As String = "044"       ' クロスマッチ
    Public Const ORDERTYPE_SELFBLOOD As String = "045"       ' 自己血
    Public Const ORDERTYPE_PERIPHERALSTEMCELL As String = "046"       ' 末梢血幹細胞
    Public Const ORDERTYPE_DIALYSIS As String = "047"       ' 血液透析
    Public Const ORDERTYPE_TOOTHTREATEMENT As String = "048"       ' 歯科関連処置
    Public Const ORDERTYPE_ALBUMIN As String = "049"           ' アルブミン

    Public Const ORDERTYPE_HLATYPINGTESTDONOR As String = "140"      ' HLAタイピング検査（患者）
    Public Const ORDERTYPE_HLATYPINGTESTRECIPIENT As String = "141"      ' HLAタイピング検査（ドナー）
    Public Const ORDERTYPE_BONEBANKTRANS As String = "142"               ' 骨バンク運搬保管費
    Public Const ORDERTYPE_BONEBANKCOLLECT As String = "145"             ' 骨バンク採取
    Public Const ORDERTYPE_HEMOPERFUSIO As String = "147"             ' 同種血液（臍帯血管理料）

    ''' <summary>
    ''' The 1xx and 2xx codes elsewhere in this list are separate values, not sub-codes of the 0xx
    ''' entries; "171" is a different order type from "071" even though both carry the X-ray
    ''' comment.
    ''' </summary>
    Public Const ORDERTYPE_OPERATION As String = "051"           ' 手術
    Public Const ORDERTYPE_ANESTHESIA As String = "054"          ' 麻酔

    Public Const ORDERTYPE_LABORATORYTEST As String = "060"      ' 検体検査実施料
    Public Const ORDERTYPE_PHYSIOLOGICALTEST As String = "061"   ' 生体検査
    Public Const ORDERTYPE_PHYSIOLOGICALDEPTEST As String = "062"    '生体検査（眼科・耳鼻科等）
    Public Const ORDERTYPE_BACTERIALTEST As String = "063"       ' 細菌検査
    Public Const ORDERTYPE_DIAGNOSTICSPECIMEN As String = "064"  ' 診断用病理標本作製
    Public Const ORDERTYPE_OBSTETRICSGYNECOLOGY As String = "065" '産婦人科
    Public Const ORDERTYPE_SUBCONTRACTORTEST As String = "066"  ' 外注検査
    Public Const ORDERTYPE_EmergencyTest As String = "067"  ' 緊急検査
    Public Const ORDERTYPE_AUTOLOGOUSTEST As String = "068"  ' 自家検査
    Public Const ORDERTYPE_BLOODLEVELTEST As String = "069"  ' 血中濃度薬物検査実施料

    Public Const ORDERTYPE_ENDOSCOPE As String = "160"  ' 内視鏡関連
    Public Const ORDERTYPE_PATHOLOGICALTEST As String = "161"  ' 病理検査
    Public Const ORDERTYPE_LOADINGTEST As String = "162" ' 負荷検査
    Public Const ORDERTYPE_ENDOSCOPEDEP As String = "163" ' 内視鏡関連（科別）
    Public Const ORDERTYPE_NEEDLESTICKINJURY As String = "164"
    Public Const ORDERTYPE_PATHOLOGICALTESTDEP As String = "165" ' 病理検査（科別）
    Public Const ORDERTYPE_ULTRASONICDEP As String = "166" ' 超音波検査

    Public Const ORDERTYPE_XRAY As String = "071"            ' Ｘ線検査
    Public Const ORDERTYPE_XRAYCONTRAST As String = "072"    ' Ｘ線検査（造影剤使用）
    Public Const ORDERTYPE_CTSCAN As String = "073"            ' ＣＴスキャン用
    Public Const ORDERTYPE_MRI As String = "074"            ' ＭＲＩ用
    Public Const ORDERTYPE_RADIOISOTOPE As String = "075"            ' 放射線同位元素検査
    Public Const ORDERTYPE_ULTRASOUND As String = "076"            ' 超音波検査
    Public Const ORDERTYPE_ANGIOGRAPHY As String = "077"        ' 造影検査
    Public Const ORDERTYPE_CATHETER As String = "078"        ' 血管造影等カテーテル検査
    Public Const ORDERTYPE_RADIOTHERAPY As String = "079"        ' 放射線治療
    Public Const ORDERTYPE_XRAYRESERVE As String = "171"        ' Ｘ線検査
    Public Const ORDERTYPE_PET As String = "172"        ' ＰＥＴ検査
    Public Const ORDERTYPE_PIC As String = "173"        ' ＰＩＣ検査
    Public Const ORDERTYPE_ERCT As String = "174"        ' 救急専用ＣＴ
    Public Const ORDERTYPE_GENERALCT As String = "175"        ' 一般ＣＴ
    Public Const ORDERTYPE_GENERALMRI As String = "176"        ' 一般ＭＲＩ
    Public Const ORDERTYPE_RADIOTHERAPYCT As String = "177"            ' 放射線治療用ＣＴ
    Public Const ORDERTYPE_XRAYPORTABLE As String = "178"            ' Ｘ線検査(ポータブル)
    Public Const ORDERTYPE_ERXRAY As String = "179"            ' Ｘ線検査(救急)
    Public Const ORDERTYPE_RADIOTHERAPYXRAY As String = "271"            ' 放射線治療用Ｘ線
    Public Const ORDERTYPE_XRAYCONTRASTPORTABLE As String = "272"    ' Ｘ線検査（造影剤使用/ポータブル）
    Public Const ORDERTYPE_XRAYCONTRASTOPE As String = "273"    ' Ｘ線検査（造影剤使用/手術室）
    Public Const ORDERTYPE_XRAYCONTRASTER As String = "274"    ' Ｘ線検査（造影剤使用/救急）

    Public Const ORDERTYPE_REHABILITATION As String = "081"      ' リハビリテーション
    Public Const ORDERTYPE_MIGRATION As String = "091"        ' 転科
    Public Const ORDERTYPE_FEED As String = "092"        ' 給食
    Public Const ORDERTYPE_MOVESCHEDULE As String = "093"        ' 移動予約
    Public Const ORDERTYPE_OUTFEED As String = "097"        ' 食事追加
    Public Const ORDERTYPE_DOCTORTASK As String = "191"      ' ドクタータスク
    Public Const ORDERTYPE_NURCETASK As String = "192"      ' ナーステスク
    Public Const ORDERTYPE_TEAMMEDICALCARE As String = "193"      ' チーム医療依頼

    Public Const ORDERTYPE_COUNSELING As String = "291"              ' カウンセリング
    Public Const ORDERTYPE_PHYSICALTEST As String = "292"            ' 体力測定
    Public Const ORDERTYPE_OPHTHALMOLOGY As String = "293"
    ''' <summary>
    ''' Sub-types are single-character strings and are used alongside an order type rather than in
    ''' its place, so "1" here never clashes with the three-character order codes.
    ''' </summary>
    Public Const ORDERSUBTYPE_ADMISSION As String = "1"     ' 入院
    Public Const ORDERSUBTYPE_DISCHARGE As String = "2"     ' 退院
    Public Const ORDERSUBTYPE_DEPARTMENT As String = "3"     ' 転科・転棟
    Public Const ORDERSUBTYPE_WARDROOM As String = "4"     ' 転室
    Public Const ORDERSUBTYPE_OUTING As String = "5"     ' 外出
    Public Const ORDERSUBTYPE_BACK As String = "6"     ' 外泊
    Public Const ORDERSUBTYPE_PREPAREDE As String = "7"     ' 食止め

    ''' <summary>
    ''' Post classes are single-character strings "1" to "5".
    ''' </summary>
    Public Const POSTCLASS_ENFORCEMENT As String = "1"     ' 屋上階
    Public Const POSTCLASS_DEPARTMENT As String = "2"     ' 科
    Public Const POSTCLASS_WARD As String = "3"     ' 病棟
    Public Const POSTCLASS_INCIDENT As String = "4"     ' 出来事
    Public Const POSTCLASS_POSITION As String = "5"     ' 置き位置

    ''' <summary>
    ''' Four string codes "1" to "4", one for each named drug-check system.
    ''' </summary>
    Public Const DrugJudgeSystemDics As String = "1"
    Public Const DrugJudgeSystemPreforum As String = "2"
    Public Const DrugJudgeSystemSORA As String = "3"
    Public Const DrugJudgeSystemTosho As String = "4"

    ' 俯瞰キー
    Public Const OVERVIEW_TYPE_DOCTORORDER As String = "1"  ' 医師オーダー
    ''' <summary>
    ''' Overview keys are strings with gaps (15, 16 and 18 are absent); sorting them as text puts
    ''' "10" before "2", so convert them before any numeric ordering.
    ''' </summary>
    Public Const OVERVIEW_TYPE_INJECTORDER As String = "2"  ' 注射オーダー
    Public Const OVERVIEW_TYPE_INJECTDETAIL As String = "3" ' 注射詳細
    Public Const OVERVIEW_TYPE_DOCTORTASK As String = "4"  ' 医師要指示行為
    Public Const OVERVIEW_TYPE_NURSETASK As String = "5"  ' 看護実施
    Public Const OVERVIEW_TYPE_MOVESHEET As String = "6"  ' 転科
    Public Const OVERVIEW_TYPE_DOCUMNET As String = "7"  ' 診療録
    Public Const OVERVIEW_TYPE_FLOWSHEET As String = "8"  ' フロー
    Public Const OVERVIEW_TYPE_OUTCOME As String = "9"  ' アウトカム
    Public Const OVERVIEW_TYPE_VITALGRAPH As String = "10"  ' バイタルグラフ
    Public Const OVERVIEW_TYPE_GENERALGRAPH As String = "11"  ' 一般グラフ
    Public Const OVERVIEW_TYPE_DRUGGRAPH As String = "12"  ' 薬剤グラフ
    Public Const OVERVIEW_TYPE_DOCSHEET As String = "13"  ' 看護記録
    Public Const OVERVIEW_TYPE_DPCSHEET As String = "14"  ' DPC日数表示
    Public Const OVERVIEW_TYPE_PROGRESSRECORD As String = "17"  ' 経過記録画面
    Public Const OVERVIEW_TYPE_BALANCESHEET As String = "19"  '水分バランス
    Public Const OVERVIEW_TYPE_WAVEPICTURESHEET As String = "20"  ' ABR検査画面
    Public Const OVERVIEW_TYPE_CLINICALPATH As String = "21"    ' 看護計画関連

    ''' <summary>
    ''' "99" sits apart from the screen keys as a marker for an admission or discharge date that is
    ''' not yet fixed.
    ''' </summary>
    Public Const OVERVIEW_TYPE_UNDECIDEDDATE As String = "99"  ' 入退院日未確定日付



#Region "環境設定関数"
    ''' <summary>
    ''' ステータスカラー情報取得
    ''' </summary>
    ''' <param name="piQval">クエリキー</param>
    ''' <param name="piQData">クエリデータ</param>
    ''' <param name="piPrjName">プロジェクト名</param>
    ''' <returns>ステータスカラー</returns>
    Public Function GetStatusColor(piQval As String, piQData As String, piPrjName As String) As String
        ' Holds the setting value first and is then replaced by the stylesheet path built from it.
        Dim strStatusColor As String     ' ステータスカラー情報
        Dim strTerminalId As String
        Dim strSessionId As String
        Dim objLogFile As LogFileFunction
        Dim objCommon As CommonModel
        Dim objDecQuery As Hashtable

        ' バッファ初期化
        strTerminalId = ""
        ' Empty ids make the fallback below run when no query string is passed.
        strSessionId = ""

        ' インスタンス生成
        objCommon = New CommonModel()
        ' This empty table is replaced by the decrypted result whenever piQval is non-empty.
        objDecQuery = New Hashtable()
        objLogFile = New LogFileFunction()

        ' クエリストリング取得
        If piQval <> "" Then
            ' Decryption takes both the query key and its data; "TerminalId" and "LoginSId" are
            ' the only entries read, and the table is dropped right after.
            objDecQuery = objCommon.GetDcryptQueryString(piQval, piQData)
            strTerminalId = objDecQuery("TerminalId")
            strSessionId = objDecQuery("LoginSId")
            ' ハッシュテーブルのクリア
            objDecQuery = Nothing
        End If

        ' VB string equality treats Nothing as "", so a missing "TerminalId" key is also caught
        ' here; the vbNullString test adds no further case.
        If strTerminalId = "" Or strTerminalId = vbNullString Then
            strTerminalId = "dummyManGo"
            ' Placeholder ids let the setting lookup and the log call run without a real login.
            strSessionId = "dummyManGo"
            ' "hhmmssffff" uses a 12-hour clock, so 14:05:09.1234 gives "0205091234" and the id
            ' becomes "dummyManGo0205091234"; Now is read twice, so the terminal and session ids
            ' can differ in their last digits.
            strTerminalId = strTerminalId & Now.ToString("hhmmssffff")
            strSessionId = strSessionId & Now.ToString("hhmmssffff")
        End If


        ' ステータスカラーの取得
        strStatusColor = objCommon.GetEnvironmentSetupData(strTerminalId, strSessionId, "Cm", "Settings", "StatusColor", "Key", 1)

        ' オブジェクトの破棄
        objCommon = Nothing

        ' ステータスカラーの先頭にCSSの相対パスを付加
        If strStatusColor <> "" Then
            ' The setting value becomes part of a file name, e.g. "2" gives
            ' "../../WebCommon/Content/status_color_2.css", relative to the page that links it.
            strStatusColor = "../../WebCommon/Content/status_color_" & strStatusColor & ".css"
        Else
            ' An empty return lets the view emit no stylesheet link; the log names the requesting
            ' view through piPrjName so the missing setting can be traced.
            strStatusColor = ""
            ' ログ出力
            objLogFile.WriteLog(strTerminalId, LogFileFunction.LogType.ErrorLog, _
                                             "CommonModule", _
                                             "GetStatusColor", _
                                             "環境設定マスタからステータス色情報が取得できません。【ｷｰ情報 Cm,Setting,StatusColor,Key】 対象View：" & piPrjName)
        End If
        ' The log object is released only after the optional error write, so it stays usable in
        ' both branches.
        objLogFile = Nothing
        ' Returns either a full relative CSS path or "", never the bare setting value.
        Return strStatusColor
    End Function

    Public Function GetProcessID(ByRef piCacheFunction As CacheFunction) As String
        ' Declared as Object, so the GetProcessID call below is bound at run time; a static object
        ' without that method fails only when the call is made.
        Dim objStatic As Object = Nothing

        ' The object comes from the cache's Factory by the key "User.Test"; piCacheFunction is
        ' passed ByRef but is not reassigned here.
        objStatic = piCacheFunction.Factory.Static("User.Test")
        ' The id is read from the cached static object on each call and is not stored in this
        ' module.
        Dim strTerminalId As String = objStatic.GetProcessID()

        ' Returns whatever string that object reports, with no check for empty or Nothing.
        Return strTerminalId
    End Function
#End Region
End Module
