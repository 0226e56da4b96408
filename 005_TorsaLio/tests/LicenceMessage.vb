Option Strict Off
Option Explicit On

Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' With no licence key the core checks show their message and go on. Under Mono (Xvfb) the message
''' is a WinForms form that nobody sits at, so a watcher answers it as a user would (OK). The checks
''' themselves run unchanged; plug-in checks still refuse.
''' </summary>
Friend Module LicenceMessage
    Private m_Watcher As Thread
    ''' <summary>How many times a message was answered.</summary>
    Friend Answered As Integer

    Friend Sub AnswerWhenShown()
        If m_Watcher IsNot Nothing Then Return
        m_Watcher = New Thread(AddressOf Watch) With {.IsBackground = True, .Name = "licence message watcher"}
        m_Watcher.Start()
    End Sub

    Private Sub Watch()
        Do
            Try
                For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                    If f.GetType().FullName.StartsWith("System.Windows.Forms.MessageBox") AndAlso f.IsHandleCreated Then
                        f.BeginInvoke(New Action(AddressOf f.Close))
                        Interlocked.Increment(Answered)
                    End If
                Next
            Catch
                ' The form went away meanwhile; look again.
            End Try
            Thread.Sleep(50)
        Loop
    End Sub
End Module
