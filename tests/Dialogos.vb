Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Closes the message boxes a job opens (they would block the run) and keeps "title: text" of each.
''' A WinForms timer made on the test's thread ticks inside the message box's modal loop.
''' </summary>
Public Class Dialogos
    Public Shared Function Cerrar(accion As Action, Optional respuesta As DialogResult = DialogResult.OK) As List(Of String)
        Dim vistos As New List(Of String)
        Dim reloj As New Timer With {.Interval = 30}
        AddHandler reloj.Tick,
            Sub()
                For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                    If f.GetType().Name = "MessageBoxForm" Then
                        Dim texto = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)
                        vistos.Add(f.Text & ": " & CStr(texto))
                        f.DialogResult = respuesta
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
