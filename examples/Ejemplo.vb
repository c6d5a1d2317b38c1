' Opens the client-1 school database, adds a course and a student, and lists the students.
Module Ejemplo
    Sub Main()
        Dim rutacn As String = ConexionDB.ObtenerConexionBDCliente(1)
        ' Course names are unique, so each run adds its own.
        Dim nombre As String = "1° Medio " & Now.ToString("HHmmss")
        ConexionDB.addCursos(nombre, 9, rutacn)
        Dim curso As Integer = ConexionDB.loadCursos(rutacn).Select("Curso = '" & nombre & "'")(0)("IdCurso")

        ' One level row per subject: column 1 is the subject-grade relation, column 3 the level.
        Dim niveles As New DataGridView
        niveles.AllowUserToAddRows = False
        niveles.Columns.Add("Asignatura", "Asignatura")
        niveles.Columns.Add("IdRel", "IdRel")
        niveles.Columns.Add("Nivel", "Nivel")
        niveles.Columns.Add("IdNivel", "IdNivel")
        niveles.Rows.Add("Matemática", 1, "Inicial", 1)
        ConexionDB.addAlumnos("124", "Ana Pérez", niveles, curso, rutacn, "ana@example.org", 1, False)

        For Each fila As DataRow In ConexionDB.loadAlumnos(rutacn).Rows
            Console.WriteLine("{0}  {1}  {2}", fila("Rut"), fila("Nombre"), fila("Curso"))
        Next
    End Sub
End Module
