Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Closes the message boxes a job opens (they would block the run) and keeps "title: text" of each.
''' A WinForms timer made on the test's thread ticks inside the message box's modal loop.
''' With ruta, an open/save file dialog gets that file name, and a folder dialog that path (both are
''' Mono's CommonDialog form), and is accepted; "title: ruta" is kept for it.
''' </summary>
Public Class Dialogos
    Public Shared Function Cerrar(accion As Action, Optional respuesta As DialogResult = DialogResult.OK, Optional ruta As String = Nothing) As List(Of String)
        Dim vistos As New List(Of String)
        Dim reloj As New Timer With {.Interval = 30}
        AddHandler reloj.Tick,
            Sub()
                For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                    If f.GetType().Name = "MessageBoxForm" Then
                        Dim texto = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)
                        vistos.Add(f.Text & ": " & CStr(texto))
                        f.DialogResult = respuesta
                    ElseIf ruta IsNot Nothing AndAlso f.Visible AndAlso f.GetType().Name = "DialogForm" Then
                        Dim dlg = f.GetType().GetField("owner", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)
                        vistos.Add(f.Text & ": " & ruta)
                        If TypeOf dlg Is FileDialog Then
                            Campo(dlg, "fileNameComboBox").Text = ruta
                            Campo(dlg, "openSaveButton").PerformClick()
                        ElseIf TypeOf dlg Is FolderBrowserDialog Then
                            CType(dlg, FolderBrowserDialog).SelectedPath = ruta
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

    Private Shared Function Campo(dlg As Object, nombre As String) As Object
        Return GetType(FileDialog).GetField(nombre, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(dlg)
    End Function
End Class
