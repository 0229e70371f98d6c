' Message boxes are modal: a WinForms timer on the test's own thread closes the one that an action
' shows and keeps its title and text (Mono's MessageBoxForm holds the text in msgbox_text).
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module MessageBoxes
    Function Shown(ByVal action As Action) As String()
        Dim seen() As String = Nothing
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick, Sub()
                                       If Application.OpenForms.Count = 0 Then Return
                                       Dim box As Form = Application.OpenForms(0)
                                       seen = {box.Text, box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box)}
                                       box.Close()
                                   End Sub
            timer.Start()
            action()
        End Using
        Return seen
    End Function
End Module
