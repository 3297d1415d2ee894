Imports System.Windows.Forms

Module Pump
    ' Runs the Windows Forms message loop of the test thread until the condition holds or the
    ' time runs out, so timers and Invoke calls of the form under test are handled.
    Function Until(condition As Func(Of Boolean), Optional seconds As Double = 20) As Boolean
        Dim deadline = DateTime.Now.AddSeconds(seconds)
        While Not condition() AndAlso DateTime.Now < deadline
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
        Return condition()
    End Function
End Module
