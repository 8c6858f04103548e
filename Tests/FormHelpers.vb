Imports System.Reflection
Imports System.Threading

''' <summary>
''' What the GUI tests (TrendView, BioCommandReports, SelLoops) share: a form's controls and fields by the names in
''' its code, events raised as a control raises them on input, and the message loop pumped.
''' </summary>
Friend Module FormHelpers
    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic

    ''' <summary>A control or field of a form, by its name in the form's code.</summary>
    Function Member(Of T)(ByVal owner As Object, ByVal name As String) As T
        Dim p As PropertyInfo = owner.GetType().GetProperty(name, Flags)
        If p IsNot Nothing Then Return CType(p.GetValue(owner), T)
        Return CType(owner.GetType().GetField(name, Flags).GetValue(owner), T)
    End Function

    ''' <summary>Raises a control's event as the control does on input (OnMouseDown, OnDragDrop, OnKeyDown...).</summary>
    Sub Raise(ByVal c As Control, ByVal method As String, ByVal e As EventArgs)
        c.GetType().GetMethod(method, Flags, Nothing, {e.GetType()}, Nothing).Invoke(c, {e})
    End Sub

    ''' <summary>Pumps messages for a while.</summary>
    Sub Pump(ByVal ms As Integer)
        Dim until As Date = Date.Now.AddMilliseconds(ms)
        Do While Date.Now < until
            Application.DoEvents()
            Thread.Sleep(20)
        Loop
    End Sub

    ''' <summary>Pumps messages until the condition holds; 30 s at most.</summary>
    Sub Pump(ByVal cond As Func(Of Boolean))
        Dim until As Date = Date.Now.AddSeconds(30)
        Do Until cond()
            If Date.Now > until Then Throw New TimeoutException("the form did not get there")
            Application.DoEvents()
            Thread.Sleep(20)
        Loop
    End Sub
End Module
