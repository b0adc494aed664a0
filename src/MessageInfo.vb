''' <summary>
''' Carries one display message: its IDs, text, font size and colour, icon, type, up to three button
''' captions, the focused button and a contact message. GetMessage fills it from the message master,
''' and the open methods of OutputFileFunction fill it for their errors.
''' </summary>
Public Class MessageInfo

    'メッセージＩＤ
    Public Enum MsgType
        Normal = 0
        UserCheck
        AutoClose
    End Enum
    'フォントサイズ
    Public Enum FontSizeType
        Normal = 0
        Large
        Small
    End Enum
    'フォント色
    Public Enum FontColorType
        Black = 0
        Blue
        Red
    End Enum
    'アィコン
    Public Enum IconType
        None = 0
        Err
        Question
        Warning
        Information
    End Enum

    Public Property SubId As String
    Public Property MsgId As String
    Public Property Message As String
    Public Property MessageType As MsgType
    Public Property FontSize As FontSizeType
    Public Property FontColor As FontColorType
    Public Property Icon As IconType
    Public Property BottonCount As Integer
    ''' <summary>
    ''' A public array field with indices 0 to 2, so callers may replace it; the open methods of
    ''' OutputFileFunction reset it to a one-element array.
    ''' </summary>
    Public BottonCaption(2) As String
    Public Property BottonFocus As Integer
    Public Property ContactMessage As String
End Class
