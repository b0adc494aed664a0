'==============================================================================
'   [クラス名]  LoginCheckResultModel クラス
'       共通Model - Ver7.0L30
'   [機能]
'       ユーザ及びセッションカウンタの正当性チェック結果
'   [備考]
'
'==============================================================================
Public Class LoginCheckResultModel
    ''' <summary>
    ''' A new instance starts with a code of 0 and, through As New on ErrMsgInfo, a MessageInfo that
    ''' is not Nothing. Callers can read both members before any check fills them in, unless someone
    ''' later assigns Nothing.
    ''' </summary>
    Property ErrorHandle As Integer = 0                 ' エラーコード
    ''' <summary>
    ''' This is built only by MessageInfo's own constructor. Unlike MessageInfoModel, no defaults
    ''' such as an OK button caption are applied here.
    ''' </summary>
    Property ErrMsgInfo As New MessageInfo              ' エラーメッセージ情報
End Class

'==============================================================================
'   [クラス名]  MenuResultModel クラス
'       共通Model - Ver7.0L40
'   [機能]
'       利用可能メニュー一覧取得の結果（ログイン情報）
'   [備考]
'
'==============================================================================
Public Class MenuResultModel
    Property UserName As String = String.Empty            ' ユーザ名
    ''' <summary>
    ''' This count is kept apart from MenuInfo, and nothing here keeps it equal to MenuInfo.Length.
    ''' Whoever fills the result must set both: for three menu entries, MenuItemCount = 3 and a
    ''' three-element array.
    ''' </summary>
    Property MenuItemCount As Integer = 0               ' メニュー項目数
    ''' <summary>
    ''' This is a public field with no initializer, so it is Nothing until assigned, unlike the
    ''' neighbouring properties. Code that loops over it needs a Nothing check.
    ''' </summary>
    Public MenuInfo As MenuInfoModel()                  ' メニュー情報
    ''' <summary>
    ''' As New gives each MenuResultModel its own LoginCheckResultModel with ErrorHandle 0, so the
    ''' menu data and the login check outcome travel back in one object.
    ''' </summary>
    Property LoginCheckResult As New LoginCheckResultModel          ' ユーザ及びセッションカウンタの正当性チェック結果
End Class

'==============================================================================
'   [クラス名]  MenuInfoModel クラス
'       共通Model - Ver7.0L40
'   [機能]
'       メニュー情報
'   [備考]
'
'==============================================================================
Public Class MenuInfoModel
    ''' <summary>
    ''' Text members default to String.Empty and numeric ones to 0, so a partly filled entry reads
    ''' as empty values rather than Nothing.
    ''' </summary>
    Property MenuItem As String = String.Empty            ' メニュー項目ID
    Property MenuName As String = String.Empty            ' メニュー名（格納画面名）
    Property FontSize As Integer = 0                    ' フォントサイズ
    Property IconType As String = String.Empty            ' アイコン種別
    Property CallType As Integer = 0                    ' コール種別
    Property CallFunction As String = String.Empty        ' 機能名
    Property Parameter As String = String.Empty           ' パラメータ
    Property ProgramTitle As String = String.Empty        ' プログラム名称
    Property MultiFlg As Integer = 0                    ' 複数起動フラグ

End Class

'==============================================================================
'   [クラス名]  FormLayoutResultModel クラス
'       共通Model - Ver7.0L60
'   [機能]
'       画面項目情報取得の結果（画面項目情報）
'   [備考]
'
'==============================================================================
Public Class FormLayoutResultModel
    ''' <summary>
    ''' The position and size are plain Integers with no range check, and all four start at 0.
    ''' </summary>
    Property TopLocation As Integer = 0                 ' TOP位置
    Property LeftLocation As Integer = 0                ' LEFT位置
    Property HeightSize As Integer = 0                  ' 高さ
    Property WidthSize As Integer = 0                   ' 幅
    ''' <summary>
    ''' LayoutResultModel carries a value of the same kind under the name WindowStatus, so copying
    ''' between the two types has to map this member by hand.
    ''' </summary>
    Property FormState As Integer = 0                   ' 表示状態
    ''' <summary>
    ''' This is the only member of the class without an initializer, so it stays Nothing until set.
    ''' Callers that concatenate or compare it must allow for Nothing.
    ''' </summary>
    Property OtherInfo As String                        ' その他情報
    Property LoginCheckResult As New LoginCheckResultModel          ' ユーザ及びセッションカウンタの正当性チェック結果
End Class

'==============================================================================
'   [クラス名]  OutputFileResultModel クラス
'       共通Model - Ver7.3D10
'   [機能]
'       出力ファイル取得の結果（出力ファイル情報）
'   [備考]
'
'==============================================================================
Public Class OutputFileResultModel
    ''' <summary>
    ''' Both paths start as String.Empty. LoginCheckResult exists from construction, so it can be
    ''' inspected even when neither path was set.
    ''' </summary>
    Property ClientFilePath As String = String.Empty        ' ダウンロード先ファイルパス
    Property TempFileURL As String = String.Empty           ' 一時ファイルURL
    Property LoginCheckResult As New LoginCheckResultModel          ' ユーザ及びセッションカウンタの正当性チェック結果
End Class


'==============================================================================
'   [クラス名]  PatientBaseInfoResultModel クラス
'       共通Model - Ver7.3H05
'   [機能]
'       キャッシュ患者基本情報取得の結果（患者基本情報）
'
'   [備考]
'
'==============================================================================
''' <summary>
''' キャッシュ患者基本情報取得の結果
''' </summary>
''' <remarks></remarks>
Public Class PatientBaseInfoResultModel
    ''' <summary>
    ''' Every member of this class is a String defaulting to String.Empty, including age, birth date
    ''' and the codes. Any arithmetic or date comparison requires the caller to parse them first.
    ''' </summary>
    Property PatientId As String = String.Empty                                     '患者ID
    Property PatientKanaName As String = String.Empty                               '患者カナ氏名
    Property PatientKanjiName As String = String.Empty                              '患者漢字氏名
    ''' <summary>
    ''' KaretAge pairs with Age as KarteBirthDay pairs with BirthDay and the Karte-prefixed blood
    ''' type members pair with their plain counterparts. Each pair is filled independently, and
    ''' nothing here makes the two values agree.
    ''' </summary>
    Property KaretAge As String = String.Empty                                      'カルテ内年齢
    Property Age As String = String.Empty                                           '年齢
    Property KarteBirthDay As String = String.Empty                                 'カルテ内生年月日
    Property BirthDay As String = String.Empty                                      '生年月日
    Property Sex As String = String.Empty                                           '性別区分
    Property PatientPhoto As String = String.Empty                                  '患者写真
    Property KarteAboType As String = String.Empty                                  'カルテ内ABO式血液型
    Property AboType As String = String.Empty                                       'ABO式血液型
    Property RhType As String = String.Empty                                        'RH式血液型
    Property KarteBloodType As String = String.Empty                                'カルテ内血液型
    Property BloodType As String = String.Empty                                     '血液型
    Property OtherBloodType As String = String.Empty                                'その他血液型
    Property KarteBloodTypeClass As String = String.Empty                           'カルテ内血液型コード
    Property BloodTypeClass As String = String.Empty                                '血液型コード
    Property OtherBloodTypeClass As String = String.Empty                           'その他の血液型コード
    ''' <summary>
    ''' RetState is a String, not an Integer like ErrorHandle elsewhere. It is this class's only
    ''' status member; the class has no LoginCheckResult.
    ''' </summary>
    Property RetState As String = String.Empty                                      'リターンコード
End Class

'==============================================================================
'   [クラス名]  ProcessingResultModel クラス
'       共通Model - Ver7.3H05
'   [機能]
'       処理結果（処理結果）
'
'   [備考]
'
'==============================================================================
''' <summary>
''' 処理結果
''' </summary>
''' <remarks></remarks>
Public Class ProcessingResultModel
    ''' <summary>
    ''' The members and defaults match LoginCheckResultModel, but the two classes are unrelated
    ''' types. An instance of one cannot be assigned to a variable of the other without copying
    ''' fields.
    ''' </summary>
    Property ErrorHandle As Integer = 0     '共通エラーコード
    Property ErrMsgInfo As New MessageInfo  'エラーメッセージ情報
End Class


'==============================================================================
'   [クラス名]  LayoutResultModel クラス
'       共通Model - Ver7.4D05
'   [機能]
'       レイアウト取得の結果（レイアウト）
'
'   [備考]
'
'==============================================================================
Public Class LayoutResultModel
    ''' <summary>
    ''' None of these properties has an initializer. The constructor below sets them all, so the
    ''' defaults live in one place.
    ''' </summary>
    Property LayoutName As String       'レイアウト名称
    Property TopLocation As Integer     '画面表示位置（TOP）
    Property LeftLocation As Integer    '画面表示位置（LEFT）
    Property HeightSize As Integer      '画面表示位置（縦）
    Property WidthSize As Integer       '画面表示位置（横）
    Property WindowStatus As Integer    '状態
    Property OtherInfo As String        'その他情報
    ''' <summary>
    ''' This is declared without As New, so only the constructor's assignment keeps it from being
    ''' Nothing after construction.
    ''' </summary>
    Property LoginCheckResult As LoginCheckResultModel 'ユーザ及びセッションカウンタの正当性チェック結果

    ''' <summary>
    ''' Runs on every New LayoutResultModel. The Integer assignments repeat what Integer already
    ''' holds, but the String and object assignments are what keep those members from being Nothing.
    ''' </summary>
    Public Sub New()
        With Me
            .LayoutName = String.Empty
            .TopLocation = 0
            .LeftLocation = 0
            .HeightSize = 0
            .WidthSize = 0
            .WindowStatus = 0
            .OtherInfo = String.Empty
            ' Each instance gets its own LoginCheckResultModel, which creates its own MessageInfo
            ' through As New. Changing one result's message therefore does not reach another
            ' result, unless the same object is later assigned to both.
            .LoginCheckResult = New LoginCheckResultModel
        End With
    End Sub
End Class

'==============================================================================
'   [クラス名]  UsageHistoryResultModel クラス
'       共通Model - Ver7.4Q10
'   [機能]
'   　　　履歴画面情報一覧取得の結果
'
'   [備考]
'
'==============================================================================
Public Class UsageHistoryResultModel
    ''' <summary>
    ''' RowCount sits beside a single ItemCode and ItemName pair rather than a list. It is not
    ''' computed from them and must be set by whoever builds the result.
    ''' </summary>
    Property RowCount As Integer = 0                                ' 一覧件数
    Property ItemCode As String = String.Empty                      '履歴項目コード
    Property ItemName As String = String.Empty                      '履歴項目名称
    Property LoginCheckResult As New LoginCheckResultModel          ' ユーザ及びセッションカウンタの正当性チェック結果
End Class

'==============================================================================
'   [クラス名]  PostClassResultModel クラス
'       共通Model - Ver7.4N00
'   [機能]
'           職種一覧情報取得
'
'   [備考]　
'
'==============================================================================
Public Class PostClassResultModel
    ''' <summary>
    ''' This public field is the backing store for RowCount below. Reading or writing either one
    ''' touches the same storage: setting _RowCount = 5 makes RowCount return 5. Neither path checks
    ''' the value.
    ''' </summary>
    Public _RowCount As Integer                                      '件数'
    ''' <summary>
    ''' This expanded property only passes the value through to _RowCount, with no extra logic.
    ''' </summary>
    Property RowCount As Integer
        Get
            Return _RowCount
        End Get
        Set(value As Integer)
            _RowCount = value
        End Set
    End Property
    Property PostCode As String = String.Empty                      '職種コード'
    Property PostName As String = String.Empty                      '職種名'
    Property PostSName As String = String.Empty                     '職種略称'
    Property PostSName2 As String = String.Empty                    '職種略称2'
    ''' <summary>
    ''' The data-limit dates are Integers defaulting to 0, unlike the String dates such as
    ''' ProcessDate or InfoDate. Any comparison with those must convert one side first.
    ''' </summary>
    Property LimitStartDate As Integer = 0                          'データリミット開始日'
    Property LimitEndDate As Integer = 0                            'データリミット終了日'
    Property HospitalNo As String = String.Empty                      '施設ID'
    Property LoginCheckResult As New LoginCheckResultModel          ' ユーザ及びセッションカウンタの正当性チェック結果

End Class

''' <summary>
''' The constructor fills in a ready-to-show default message: error icon, normal font, black text
''' and one button captioned OK. Members declared As New MessageInfoModel start from this default
''' rather than a bare MessageInfo.
''' </summary>
Public Class MessageInfoModel
    ''' <summary>
    ''' This has no initializer; the constructor sets it to 0 explicitly.
    ''' </summary>
    Property ErrorHandle As Integer                             ' エラーコード
    Property ErrMsgInfo As MessageInfo                ' エラーメッセージ情報
    Public Sub New()
        With Me
            .ErrorHandle = 0
            .ErrMsgInfo = New MessageInfo
            ' The listed fields are set explicitly, so these defaults do not depend on what
            ' MessageInfo's own constructor chooses for them.
            With .ErrMsgInfo
                .MsgId = String.Empty
                .Message = String.Empty
                .FontSize = MessageInfo.FontSizeType.Normal
                .FontColor = MessageInfo.FontColorType.Black
                .Icon = MessageInfo.IconType.Err
                ' BottonCount is 1 and only index 0 gets a caption, while indexes 1 and 2 are
                ' cleared to String.Empty. Because three slots are written, BottonCaption must
                ' already hold at least three entries when MessageInfo is created.
                .BottonCount = 1
                .BottonCaption(0) = "OK"
                .BottonCaption(1) = String.Empty
                .BottonCaption(2) = String.Empty
                .MessageType = MessageInfo.MsgType.Normal
                ' BottonFocus is set to 1 alongside BottonCount = 1. How that number is read is
                ' decided by the code that consumes MessageInfo.
                .BottonFocus = 1
            End With
        End With
    End Sub
End Class

'==============================================================================
'   [クラス名]  ResultModel クラス
'       共通Model
'   [機能]
'       処理結果（戻り値とメッセージ情報）
'   [備考]
'
'==============================================================================
Public Class ResultModel
    ''' <summary>
    ''' A ResultModel starts with an empty Result string and the OK-button default message from
    ''' MessageInfoModel.
    ''' </summary>
    Property Result As String = String.Empty                        ' 戻り値
    Property MessageInfo As New MessageInfoModel                    ' メッセージ情報
End Class

'==============================================================================
'   [クラス名]  AccessLogParaInfo クラス
'       共通Model
'   [機能]
'       AccessLog書込みのパラメータ
'   [備考]
'
'==============================================================================
Public Class AccessLogParaInfo
    ''' <summary>
    ''' Every parameter is a String defaulting to String.Empty, including date, time, sequence and
    ''' IP. An entry can be built with only the relevant members set, and the rest read as empty
    ''' rather than Nothing.
    ''' </summary>
    Property DeviceType As String = String.Empty                    ' デバイス種別
    Property TerminalId As String = String.Empty                    ' 端末ID
    Property TerminalIp As String = String.Empty                    ' 端末IP
    Property UserID As String = String.Empty                        ' ユーザID
    Property UserAssignCode As String = String.Empty                ' ユーザ所属コード
    Property PatientId As String = String.Empty                     ' 患者ID
    Property PatientDepartmentCode As String = String.Empty         ' 患者診療科コード
    Property FuncCode As String = String.Empty                      ' 機能コード
    Property InformationType As String = String.Empty               ' 情報種別
    Property OperationType As String = String.Empty                 ' 操作種別
    Property InfoId As String = String.Empty                        ' 情報ID
    Property InfoSeq As String = String.Empty                       ' 情報連番
    Property InfoSubId As String = String.Empty                     ' 情報サブID
    Property InfoType As String = String.Empty                      ' 情報タイプ
    Property InfoDate As String = String.Empty                      ' 情報日付
    Property InfoTime As String = String.Empty                      ' 情報時刻
End Class

'==============================================================================
'   [クラス名]  GeneralReturnDataModel クラス
'       共通Model
'   [機能]
'       汎用の戻り値リスト（コードと名称）
'   [備考]
'
'==============================================================================
Public Class GeneralReturnDataModel
    ''' <summary>
    ''' This starts as an empty list, so a lookup that found nothing shows Count = 0 without needing
    ''' a Nothing check.
    ''' </summary>
    Property GeneralReturnDataList As New List(Of GeneralReturnData) ' 戻り値リスト
    Property MessageInfo As New MessageInfoModel                    ' メッセージ情報
End Class

Public Class GeneralReturnData
    Property MainCode As String = String.Empty                      ' コード
    Property MainName As String = String.Empty                      ' 名称
End Class

'==============================================================================
'   [クラス名]  MessageBoardCount クラス
'       共通Model
'   [機能]
'       メッセージボードアイコン表示情報
'   [備考]
'
'==============================================================================
Public Class MessageBoardCount
    ''' <summary>
    ''' CountAll is an Integer while UnReadCount below is a String. The two counts cannot be
    ''' compared or summed without converting UnReadCount first.
    ''' </summary>
    Property CountAll As Integer = 0                                ' 全件数
    Property UnReadCount As String = String.Empty                   ' 未読件数
    Property IconClass As String = String.Empty                     ' アイコンクラス
    Property BackGroundColor As String = String.Empty               ' 背景色
    ''' <summary>
    ''' This member is named ErrorMessageInfo here, whereas several other classes in this file call
    ''' their MessageInfoModel member MessageInfo. Code that handles both kinds must use the
    ''' matching name.
    ''' </summary>
    Property ErrorMessageInfo As New MessageInfoModel               ' メッセージ情報
End Class

'==============================================================================
'   [クラス名]  AdmissionDateTime クラス
'       共通Model
'   [機能]
'       患者入院日時
'   [備考]
'
'==============================================================================
Public Class AdmissionDateTime
    ''' <summary>
    ''' Date and time are kept as two separate Strings, both empty by default.
    ''' </summary>
    Property AdmissionDate As String = String.Empty                 ' 入院日
    Property AdmissionTime As String = String.Empty                 ' 入院時刻
End Class

'==============================================================================
'   [クラス名]  LayOutModel クラス
'       共通Model
'   [機能]
'       レイアウト一括保存の1件分
'   [備考]
'
'==============================================================================
Public Class LayOutModel
    ''' <summary>
    ''' Unlike LayoutResultModel, this class carries the keys programId, admitClass, layoutCode and
    ''' ctrl, and it has no LoginCheckResult.
    ''' </summary>
    Property programId As String = String.Empty                     ' プログラムID
    Property admitClass As String = String.Empty                    ' 入外区分
    Property layoutCode As String = String.Empty                    ' レイアウトコード
    Property layoutName As String = String.Empty                    ' レイアウト名称
    Property ctrl As String = String.Empty                          ' コントロール
    Property topLocation As Integer = 0                             ' TOP位置
    Property leftLocation As Integer = 0                            ' LEFT位置
    ''' <summary>
    ''' These are named height and width here but HeightSize and WidthSize in LayoutResultModel, so
    ''' copying between the two types maps each member by hand.
    ''' </summary>
    Property height As Integer = 0                                  ' 高さ
    Property width As Integer = 0                                   ' 幅
    Property windowStatus As Integer = 0                            ' 状態
    Property otherInfo As String = String.Empty                     ' その他情報
End Class

'==============================================================================
'   [クラス名]  ClassItemListResultModel クラス
'       共通Model
'   [機能]
'       汎用分類項目リスト取得の結果
'   [備考]
'
'==============================================================================
Public Class ClassItemListResultModel
    ''' <summary>
    ''' This is an empty list by default, so an empty result is Count = 0 rather than Nothing.
    ''' </summary>
    Property ClassItemList As New List(Of ClassItem)                ' 分類項目リスト
    Property ErrorMessageInfo As New MessageInfoModel               ' メッセージ情報
End Class

Public Class ClassItem
    Property ItemCode As String = String.Empty                      ' 項目コード
    Property ItemName As String = String.Empty                      ' 項目名称
End Class

'==============================================================================
'   [クラス名]  LockInfoModel クラス
'       共通Model
'   [機能]
'       ロック結果とロック中の利用者情報
'   [備考]
'
'==============================================================================
Public Class LockInfoModel
    Inherits MessageInfoModel
    ''' <summary>
    ''' Because LockInfoModel inherits MessageInfoModel, the base constructor runs first. Every
    ''' instance therefore already has ErrorHandle 0 and the default OK-button message before these
    ''' lock-holder Strings, all empty by default, are filled in.
    ''' </summary>
    Property UserId As String = String.Empty                        ' ユーザID
    Property UserName As String = String.Empty                      ' ユーザ名
    Property TerminalId As String = String.Empty                    ' 端末ID
    Property ProcessDate As String = String.Empty                   ' 処理日
    Property ProcessTime As String = String.Empty                   ' 処理時刻
End Class

'==============================================================================
'   [クラス名]  ClassCalendarInfo クラス
'       共通Model
'   [機能]
'       カレンダー情報（1日分）
'   [備考]
'
'==============================================================================
Public Class ClassCalendarInfo
    ''' <summary>
    ''' These three properties have no initializer, and the constructor below is the only one this
    ''' class declares. There is no parameterless New, so every instance must be created with a
    ''' date, holiday flag and holiday name.
    ''' </summary>
    Property CalendarDate As String                                 ' 日付
    Property HolidayFlg As String                                   ' 休日区分
    Property HolidayName As String                                  ' 休日名称
    ''' <summary>
    ''' Unlike the other three members, this one is created by As New before the constructor body
    ''' runs.
    ''' </summary>
    Property LoginCheckResult As New LoginCheckResultModel          ' ユーザ及びセッションカウンタの正当性チェック結果

    Public Sub New(ByVal calendarDate As String, ByVal holidayFlg As String, ByVal holidayName As String)
        ' Me. is required because the parameters differ from the property names only by letter
        ' case, which Visual Basic ignores. Without it, calendarDate = calendarDate would assign
        ' the parameter to itself and leave the property Nothing.
        Me.CalendarDate = calendarDate
        Me.HolidayFlg = holidayFlg
        Me.HolidayName = holidayName
    End Sub
End Class

'==============================================================================
'   [クラス名]  InsuranceMasterListModel クラス
'       共通Model
'   [機能]
'       マスタ保険一覧
'   [備考]
'
'==============================================================================
Public Class InsuranceMasterListModel
    ''' <summary>
    ''' ItemCount is separate from InsuranceMasterInfo.Count, and nothing here keeps them in step.
    ''' Adding two items leaves ItemCount at 0 until it is set to 2.
    ''' </summary>
    Property ItemCount As Integer = 0                               ' 件数
    Property InsuranceMasterInfo As New List(Of InsuranceMasterInfoModel) ' 保険一覧
    Property MessageInfo As New MessageInfoModel                    ' メッセージ情報
End Class

Public Class InsuranceMasterInfoModel
    Property InsuranceCode As String = String.Empty                 ' 保険コード
    Property InsuranceName As String = String.Empty                 ' 保険名称
End Class

'==============================================================================
'   [クラス名]  InsurancePatternListModel クラス
'       共通Model
'   [機能]
'       患者の保険パターン一覧
'   [備考]
'
'==============================================================================
Public Class InsurancePatternListModel
    ''' <summary>
    ''' This is an empty list by default; each entry holds a pattern number and a name, both
    ''' Strings.
    ''' </summary>
    Property InsurancePatternInfo As New List(Of InsurancePatternInfoModel) ' 保険パターン一覧
    Property MessageInfo As New MessageInfoModel                    ' メッセージ情報
End Class

Public Class InsurancePatternInfoModel
    Property InsurancePatternNo As String = String.Empty            ' 保険パターン番号
    Property InsurancePatternName As String = String.Empty          ' 保険パターン名称
End Class

'==============================================================================
'   [クラス名]  ProblemDispNoListModel クラス
'       共通Model
'   [機能]
'       文書のプロブレム表示番号一覧
'   [備考]
'
'==============================================================================
Public Class ProblemDispNoListModel
    Property ProblemDispNoList As New List(Of ProblemDispNoModel)   ' 表示番号一覧
    ''' <summary>
    ''' The flag is a String kept apart from the list, so the flag and the list contents are set
    ''' independently.
    ''' </summary>
    Property ProblemDispNoListDispFlg As String = String.Empty      ' 表示フラグ
    Property MessageInfo As New MessageInfoModel                    ' メッセージ情報
End Class

Public Class ProblemDispNoModel
    ''' <summary>
    ''' Each entry carries the display number together with its key and display type, all three as
    ''' Strings.
    ''' </summary>
    Property ProblemDispNo As String = String.Empty                 ' 表示番号
    Property ProblemDispNoKey As String = String.Empty              ' キー
    Property DispType As String = String.Empty                      ' 表示種別
End Class

Public Class ProblemModel
End Class

'==============================================================================
'   [クラス名]  RightFuncList クラス
'       共通Model
'   [機能]
'       アクセス可能な機能項目一覧
'   [備考]
'
'==============================================================================
Public Class RightFuncList
    ''' <summary>
    ''' This is an empty list by default; each RightFunc is a code and name pair.
    ''' </summary>
    Property RightFuncItems As New List(Of RightFunc)               ' 機能項目一覧
    Property MessageInfo As New MessageInfoModel                    ' メッセージ情報
End Class

Public Class RightFunc
    Property RightCode As String = String.Empty                     ' 機能項目コード
    Property RightName As String = String.Empty                     ' 機能項目名称
End Class

'==============================================================================
'   [クラス名]  RetCountUnReceived クラス
'       共通Model
'   [機能]
'       未受領指示件数
'   [備考]
'
'==============================================================================
Public Class RetCountUnReceived
    ''' <summary>
    ''' The count defaults to 0 and the message object is created with the instance, so callers can
    ''' read both even when no count was set.
    ''' </summary>
    Property CountUnReceived As Integer = 0                         ' 未受領件数
    Property ErrorMessageInfo As New MessageInfoModel               ' メッセージ情報
End Class

'==============================================================================
'   [クラス名]  PatientAuthenticationInfo クラス
'       共通Model
'   [機能]
'       選択患者と認証台帳
'   [備考]
'
'==============================================================================
Public Class PatientAuthenticationInfo
    Property PatientId As String = String.Empty                     ' 患者ID
    Property Authentication As String = String.Empty                ' 認証台帳
    ''' <summary>
    ''' This property is named the same as its type, unlike the MessageInfo or ErrorMessageInfo
    ''' names used for this type on other classes here.
    ''' </summary>
    Property MessageInfoModel As New MessageInfoModel               ' メッセージ情報
End Class

'==============================================================================
'   [クラス名]  AndroidFilePath クラス
'       共通Model
'   [機能]
'       スマートフォンカメラ画像格納フォルダパス
'   [備考]
'
'==============================================================================
Public Class AndroidFilePath
    ''' <summary>
    ''' None of these Strings has an initializer, so each stays Nothing until assigned, unlike the
    ''' String.Empty defaults of many other models here. String handling on them needs a Nothing
    ''' check.
    ''' </summary>
    Property IISName As String                                      ' IIS名
    Property FilePath As String                                     ' ファイルパス
    Property FileName As String                                     ' ファイル名
    Property HttpFilePath As String                                 ' HTTPパス
    Property HttpHeader As String                                   ' HTTPヘッダ
    Property SaveDate As String                                     ' 保存日付
End Class

'==============================================================================
'   [クラス名]  ViewCParameterModel クラス
'       共通Model
'   [機能]
'       ビューア起動パラメータ
'   [備考]
'
'==============================================================================
Public Class ViewCParameterModel
    ''' <summary>
    ''' Both launch values start as String.Empty, and MessageInfo begins as the default OK-button
    ''' message from MessageInfoModel.
    ''' </summary>
    Property ViewURL As String = String.Empty                       ' 起動URL
    Property ExeParameter As String = String.Empty                  ' 起動パラメータ
    Property MessageInfo As New MessageInfoModel                    ' メッセージ情報
End Class

'==============================================================================
'   [クラス名]  EnviromentSetupDataModel クラス
'       共通Model
'   [機能]
'       環境設定マスタの複数項目値取得の結果
'   [備考]
'
'==============================================================================
Public Class EnviromentSetupDataModel
    ''' <summary>
    ''' This is an empty list by default; each entry holds the four IDs, valueNumber and the fetched
    ''' setValue.
    ''' </summary>
    Property EnviromentSetupList As New List(Of EnviromentSetupItemData) ' 項目リスト
    Property MessageInfo As New MessageInfoModel                    ' メッセージ情報
End Class

Public Class EnviromentSetupItemData
    Property subId As String = String.Empty                         ' サブID
    Property processId As String = String.Empty                     ' プロセスID
    Property sectionId As String = String.Empty                     ' セクションID
    Property itemId As String = String.Empty                        ' アイテムID
    ''' <summary>
    ''' This defaults to 1, the only numeric default in this file that is not 0. An item built
    ''' without setting it asks for value number 1.
    ''' </summary>
    Property valueNumber As Integer = 1                             ' 取得対象№
    Property setValue As String = String.Empty                      ' 取得値
End Class
