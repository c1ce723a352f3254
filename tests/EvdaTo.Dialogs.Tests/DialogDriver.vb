Imports System.Windows.Forms

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Answers the next modal dialog of type T that a Dialogs call opens: a timer on the test thread
''' ticks inside the dialog's message loop, finds the shown dialog and runs the answer on it.
''' </summary>
Friend Module DialogDriver
    Friend Sub AnswerNext(Of T As Form)(Answer As Action(Of T))
        Dim Ticker As New Timer With {.Interval = 50}
        Dim GiveUp As Date = Date.Now.AddSeconds(10)
        AddHandler Ticker.Tick, Sub()
                                    Dim Dialog As T = Application.OpenForms.OfType(Of T)().FirstOrDefault()
                                    If (Dialog Is Nothing OrElse Not Dialog.Visible) AndAlso Date.Now < GiveUp Then Return
                                    Ticker.Stop()
                                    Ticker.Dispose()
                                    If Dialog IsNot Nothing AndAlso Dialog.Visible Then Answer(Dialog)
                                End Sub
        Ticker.Start()
    End Sub

    Friend Function Find(Of C As Control)(Owner As Control, Name As String) As C
        Return CType(Owner.Controls.Find(Name, True)(0), C)
    End Function

    Friend Sub Click(Owner As Control, Name As String)
        Find(Of Button)(Owner, Name).PerformClick()
    End Sub
End Module
