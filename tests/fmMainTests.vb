''' <summary>
''' Drives fmMain through its controls, found by name, against the camera stand-in in stubs/.
''' </summary>
Public Class fmMainTests

    Private Shared Function Find(Of T As Control)(form As Form, name As String) As T
        Return CType(form.Controls.Find(name, True)(0), T)
    End Function

    Private Shared Function Status(form As Form) As String
        Return Find(Of StatusStrip)(form, "StatusStrip1").Items("slb1").Text
    End Function

    ''' <summary>Pumps the form's messages until the condition holds or ten seconds pass.</summary>
    Private Shared Function PumpUntil(condition As Func(Of Boolean)) As Boolean
        Dim watch = Diagnostics.Stopwatch.StartNew()
        Do Until condition()
            If watch.Elapsed.TotalSeconds > 10 Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        Loop
        Return True
    End Function

    <Fact>
    Public Sub Start_InitializesTheDriverAndSeedsAZeroCurve()
        Using form As New fmMain()
            form.Show()
            Assert.True(PumpUntil(Function() Status(form) = "APPLICATION INITIALIZED"))
            Dim pane = Find(Of ZedGraph.ZedGraphControl)(form, "zg1").GraphPane
            Assert.Equal(1, pane.CurveList.Count)
            Assert.Equal(2049, pane.CurveList(0).Points.Count)
            Assert.All(Enumerable.Range(0, 2049), Sub(i) Assert.Equal(0.0, pane.CurveList(0).Points(i).Y))
        End Using
    End Sub

End Class
