''' <summary>
''' The message list of the add-ins: every message kept gets a rising ID, so callers remember the
''' last ID before a step and look at what was added after it.
''' </summary>
Public Class TORTERIOMessaging

       <Flags()> Public Enum MsgTypes
              ' Holds no flag, so a message of this type is not kept.
              Disabled_3 = 0
              [Error] = 1
              Warning = 2
              LogOnly = 4
              All = [Error] Or Warning Or LogOnly
       End Enum

       Private Class Message
              Public ID As Long
              Public Time As Date
              Public MsgType As MsgTypes
              Public Text As String
              Public Source As String
              Public ExceptionText As String
       End Class

       Private Shared pMessages As New List(Of Message)
       Private Shared pLastID As Long = 0

       Public Shared Sub MessageAdd(ByVal Text As String, ByVal Source As String, ByVal ex As Exception, ByVal MsgType As MsgTypes, ByVal ShowNow As Boolean, ByVal Owner As IWin32Window)
              If (MsgType And MsgTypes.All) = 0 Then Exit Sub
              Dim aMsg As New Message
              pLastID += 1
              aMsg.ID = pLastID
              aMsg.Time = Date.Now
              aMsg.MsgType = MsgType
              aMsg.Text = Text
              aMsg.Source = Source
              If Not ex Is Nothing Then aMsg.ExceptionText = ex.Message Else aMsg.ExceptionText = ""
              pMessages.Add(aMsg)
              If ShowNow Then MessagesShow(aMsg.ID - 1, MsgType, Owner, False, False, False)
       End Sub

       ''' <summary>
       ''' ID of the newest message of the given types, 0 when there is none.
       ''' </summary>
       Public Shared Function MessagesLastID(ByVal MsgType As MsgTypes) As Long
              For i As Integer = pMessages.Count - 1 To 0 Step -1
                     If (pMessages(i).MsgType And MsgType) <> 0 Then Return pMessages(i).ID
              Next
              Return 0
       End Function

       ''' <summary>
       ''' True when a message with the Error flag was kept after AfterID.
       ''' </summary>
       Public Shared Function MessagesErrOccured(ByVal AfterID As Long) As Boolean
              Return pMessages.Exists(Function(m) m.ID > AfterID AndAlso (m.MsgType And MsgTypes.Error) <> 0)
       End Function

       ''' <summary>
       ''' Opens a window listing the messages after AfterID (-1: all) of the given types and returns
       ''' at once. Every caller passes the three flags False; they change nothing.
       ''' </summary>
       Public Shared Sub MessagesShow(ByVal AfterID As Long, ByVal MsgType As MsgTypes, ByVal Owner As IWin32Window, ByVal Flag1 As Boolean, ByVal Flag2 As Boolean, ByVal Flag3 As Boolean)
              Dim sb As New Text.StringBuilder
              For Each aMsg As Message In pMessages
                     If aMsg.ID > AfterID AndAlso (aMsg.MsgType And MsgType) <> 0 Then
                            sb.AppendLine(aMsg.ID & vbTab & aMsg.Time.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & aMsg.MsgType.ToString & vbTab & aMsg.Source)
                            sb.AppendLine(aMsg.Text)
                            If aMsg.ExceptionText.Length > 0 Then sb.AppendLine(aMsg.ExceptionText)
                            sb.AppendLine()
                     End If
              Next
              Dim frm As New Form
              frm.Name = "TORTERIOMessages"
              frm.Text = "TORTERIO Messages"
              frm.Width = 640
              frm.Height = 400
              Dim txt As New TextBox
              txt.Name = "txtMessages"
              txt.Multiline = True
              txt.ReadOnly = True
              txt.ScrollBars = ScrollBars.Both
              txt.Dock = DockStyle.Fill
              txt.Text = sb.ToString
              frm.Controls.Add(txt)
              frm.Show(Owner)
       End Sub

End Class
