''' <summary>
''' Opens every file named on the command line in AutoCAD, attaching to a running instance or
''' launching one first. Load exits at once when no file argument exists; otherwise it starts
''' Timer1. Each tick retries the attach and opens all files, then exits, so startup delays are
''' absorbed by repeated ticks. The shared failure counter ends the program after 181 failed ticks.
''' </summary>
Public Class Form1
    Public CADVBA
    Public myArg() As String
    Public 文件路径名 As String
    Public 等待秒数 As Short

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        myArg = Environment.GetCommandLineArgs()
        Try
            CADVBA = GetObject(, "AutoCAD.application.16")
        Catch
            Try
                文件路径名 = My.Computer.Registry.GetValue("HKEY_CLASSES_ROOT\AutoCAD.Application\CLSID", "", Nothing)
                文件路径名 = My.Computer.Registry.GetValue("HKEY_CLASSES_ROOT\Wow6432Node\CLSID\" & 文件路径名 & "\LocalServer32", "", Nothing)
            Catch
                文件路径名 = ""
            End Try

            Try
                If 文件路径名 = "" Then
                    CADVBA = CreateObject("AutoCAD.application.16")
                Else
                    CADVBA = Shell(文件路径名, AppWinStyle.MaximizedFocus, False)
                End If
            Catch
                Me.Close()
                End
            End Try


        End Try


        ' Element 0 is the program's own path, so fewer than two elements means no file to open.
        If UBound(myArg) < 1 Then
            Me.Close()
            End
        End If
        等待秒数 = 0
        Timer1.Enabled = True

    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Try
            CADVBA = GetObject(, "AutoCAD.application.16")

            For i = 1 To UBound(myArg)
                文件路径名 = myArg(i)
                CADVBA.Documents.open(文件路径名)
                CADVBA.visible = True
            Next

            Timer1.Enabled = False
            Me.Close()
            End
        Catch
            等待秒数 = 等待秒数 + 1
            If 等待秒数 > 180 Then
                Me.Close()
                End
            End If
        End Try


    End Sub
End Class
