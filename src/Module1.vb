' Backs up the device's root pim.vol to a copy beside the running executable, or restores it from
' that copy, then can force a restart. Main picks the path: with no root pim.vol it shows an error
' and stops, with a copy beside the executable it offers a restore, and otherwise it offers a
' backup. A restore renames the live file with a timestamp, copies the backup in, then renames the
' backup with the same stamp. PowerState wraps coredll.dll power calls used only for the restart
' after a restore.
Imports System.Runtime.InteropServices
Imports System.IO

Module Module1

    Public VersionInfo As New Version(1, 0, 0, 0)
    Public ReleaseType As String = "beta"

    Public Sub Main()
        Dim AppName As String = "Pim2hw3"
        Dim SelfInfo As System.Reflection.Assembly = _
        System.Reflection.Assembly.GetExecutingAssembly
        Dim SelfFolder As String = _
        System.IO.Path.GetDirectoryName(SelfInfo.Location)
        ' The leading backslash makes PimFile rooted at the device root. SelfFolder comes from
        ' GetDirectoryName without a trailing separator, so concatenation yields a path such as
        ' SelfFolder followed by "\pim.vol".
        Dim PimFile = "\pim.vol"
        Dim PimBakFile = SelfFolder + PimFile
        ' Whether pim.vol exists at the root is the only test this code uses to decide that the
        ' device is supported.
        If Not (System.IO.File.Exists(PimFile)) Then
            MsgBox("対応したWindows Mobile端末ではありません。", vbCritical, AppName)
        Else

            Try

                ' Only the presence of the backup file chooses restore over backup. After a
                ' completed restore that file is renamed, so the next run offers a backup again.
                If System.IO.File.Exists(PimBakFile) Then
                    If MsgBox("バックアップされたpim.volが存在しています。" & vbCrLf & _
                              "この端末に今すぐ復元しますか？", vbYesNo, AppName) = vbYes Then

                        ' 既存のバックアップファイルをリネーム

                        Dim dt As System.DateTime
                        dt = System.DateTime.Now
                        Dim datesets() As String = New String(4) {dt.Year.ToString, _
                                                     dt.Month.ToString, _
                                                     dt.Day.ToString, _
                                                     dt.Hour.ToString, _
                                                     dt.Minute.ToString}
                        Dim tempName As String
                        Dim newName As String = ""
                        ' The year, month, day, hour and minute are joined in that order, with no
                        ' separators, into the stamp shared by both renamed files. Two runs within
                        ' the same minute produce the same names.
                        For Each tempName In datesets
                            ' Only one-character parts are padded, so month 7 becomes "07" and
                            ' minute 5 becomes "05". The four-digit year passes unchanged, which
                            ' makes a 12-character stamp.
                            If tempName.Length = 1 Then tempName = "0" & tempName
                            newName += tempName
                        Next
                        ' Pim.vol must be moved aside before the copy, because File.Copy without
                        ' overwrite fails when the destination exists. If the copy fails, its partial
                        ' file is removed and the original is moved back before the error is shown.
                        System.IO.File.Move(PimFile, "\pim-org-" & newName & ".vol")
                        Try
                            System.IO.File.Copy(PimBakFile, PimFile)
                        Catch
                            System.IO.File.Delete(PimFile)
                            System.IO.File.Move("\pim-org-" & newName & ".vol", PimFile)
                            ' Rethrowing sends control to the outer Catch, which shows the generic
                            ' error message.
                            Throw
                        End Try
                        ' If this rename fails after a successful copy, the restored file stays in
                        ' place, but the user still sees the generic error.
                        System.IO.File.Move(PimBakFile, _
                                            SelfFolder & "\pim-bak-" & newName & ".vol")
                        MsgBox("pim.volの復元が完了しました。" & vbCrLf & _
                               "オリジナルとバックアップしたpim.volはそれぞれリネームし" & _
                               "て保存されていますので、不要な場合は別途削除してください。", _
                               vbOKOnly, "Pim2hw3")

                        If MsgBox("復元したpim.volを適用するには再起動が必要です。" & vbCrLf & _
                               "今すぐ再起動しますか？", vbYesNo, AppName) = vbYes Then
                            ' A reboot is offered because the message says the restored pim.vol
                            ' only applies after a restart.
                            Dim PS As New PowerState()
                            PS.SystemReset()
                        End If
                    End If
                Else
                    If MsgBox("pim.volのバックアップを開始してよろしいですか？", _
                              vbYesNo, AppName) = vbYes Then
                        ' The branch is reached only when the backup file is absent, so Copy
                        ' without overwrite has a free destination.
                        System.IO.File.Copy(PimFile, PimBakFile)
                        MsgBox("pim.volのバックアップが完了しました。" & vbCrLf & _
                               "再度このファイルを実行する事で復元できます。", vbOKOnly, AppName)
                    End If
                End If

            Catch ex As Exception
                ' The exception details are not used, so every failure in either path ends in this
                ' single message.
                MsgBox("予期しないエラーが発生しました。", vbCritical, AppName)
            End Try

        End If
    End Sub
    ''' <summary>
    ''' Both public methods first send PPN_UNATTENDEDMODE with data 1 through PowerPolicyNotify,
    ''' then request a forced power state. Neither method checks either return value.
    ''' </summary>
    Public Class PowerState
        Public Enum PowerRequirement As Integer
            POWER_NAME = &H1
            POWER_FORCE = &H1000
            POWER_DUMPDW = &H2000   'Unique to MS__Windows SDK 
        End Enum

        Public Enum PowerStates As Integer
            POWER_STATE_ON = &H10000
            POWER_STATE_OFF = &H20000
            POWER_STATE_CRITICAL = &H40000
            POWER_STATE_BOOT = &H80000
            POWER_STATE_IDLE = &H100000
            POWER_STATE_SUSPEND = &H200000
            POWER_STATE_UNATTENDED = &H400000
            POWER_STATE_RESET = &H800000
            POWER_STATE_USERIDLE = &H1000000   '# added in CE 5.0
            POWER_STATE_PASSWORD = &H10000000  '# added in CE 5.0
        End Enum

        Public Enum PPN_Message
            PPN_REEVALUATESTATE = 1
            PPN_POWERCHANGE = &H2  'a dependent device has chaged the powerstate 
            PPN_SUSPENDKEYPRESSED = &H4
            PPN_SUSPENDKEYRELEASED = &H5
            PPN_APPBUTTONPRESSED = &H6
            PPN_POWERBUTTONPRESSED = &H4
            PPN_UNATTENDEDMODE = &H3
            PPN_OEMBASE = &H10000
        End Enum

        <DllImport("coredll.dll", _
        EntryPoint:="PowerPolicyNotify", _
        CharSet:=CharSet.Unicode)> _
      Public Shared Function PowerPolicyNotify(ByVal dwMessage As Integer, _
                                              ByVal dwData As Integer) As Boolean
        End Function

        ''' <summary>
        ''' Passing Nothing as psState lets StateFlags alone select the target state, and
        ''' POWER_FORCE in Options forces the transition.
        ''' </summary>
        <DllImport("coredll.dll", SetLastError:=True)> _
        Public Shared Function SetSystemPowerState(ByVal psState As String, _
          ByVal StateFlags As Integer, _
          ByVal Options As Integer) As Integer
        End Function

        'もしかしたら、コールドスタート（メモリ－ROM 間コピーを含む再起動処理）
        Public Sub PowerOn()
            'Requests that the system always remain in PPN_UNATTENDEDMODE
            Dim result As Boolean _
              = PowerPolicyNotify( _
              PPN_Message.PPN_UNATTENDEDMODE, 1)

            Dim stateResult As Integer = SetSystemPowerState(Nothing, _
                    PowerStates.POWER_STATE_ON, _
                    PowerRequirement.POWER_FORCE)
        End Sub

        'コールドスタート（メモリ－ROM 間コピーを含む再起動処理）
        Public Sub SystemReset()
            'Requests that the system always remain in PPN_UNATTENDEDMODE
            Dim result As Boolean _
              = PowerPolicyNotify( _
              PPN_Message.PPN_UNATTENDEDMODE, 1)

            ' POWER_STATE_RESET combined with POWER_FORCE restarts the device, so nothing after
            ' this call in Main is expected to run.
            Dim stateResult As Integer = SetSystemPowerState(Nothing, _
                    PowerStates.POWER_STATE_RESET, _
                    PowerRequirement.POWER_FORCE)
        End Sub
    End Class
End Module
