Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Closes the message boxes a job opens (they would block the run) and keeps "title: text" of each.
''' A WinForms timer made on the test's thread ticks inside the message box's modal loop.
''' With carpeta, a folder dialog (Mono's CommonDialog form) gets that path and is accepted;
''' "title: carpeta" is kept for it.
''' </summary>
Public Class Dialogos
    Public Shared Function Cerrar(accion As Action, Optional respuesta As DialogResult = DialogResult.OK, Optional carpeta As String = Nothing) As List(Of String)
        Dim vistos As New List(Of String)
        Dim reloj As New Timer With {.Interval = 30}
        AddHandler reloj.Tick,
            Sub()
                For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                    If f.GetType().Name = "MessageBoxForm" Then
                        Dim texto = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)
                        vistos.Add(f.Text & ": " & CStr(texto))
                        f.DialogResult = respuesta
                    ElseIf carpeta IsNot Nothing AndAlso f.Visible AndAlso f.GetType().Name = "DialogForm" Then
                        Dim dlg = f.GetType().GetField("owner", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)
                        If TypeOf dlg Is FolderBrowserDialog Then
                            vistos.Add(f.Text & ": " & carpeta)
                            CType(dlg, FolderBrowserDialog).SelectedPath = carpeta
                            f.DialogResult = DialogResult.OK
                        End If
                    End If
                Next
            End Sub
        reloj.Start()
        Try
            accion()
        Finally
            reloj.Dispose()
        End Try
        Return vistos
    End Function
End Class
