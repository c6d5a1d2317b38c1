' Stand-in for System.Windows.Forms.DataVisualization.Charting (Mono's copy lacks TitleCollection.Add(String)
' and throws NotImplementedException from DataBind): a chart that keeps its titles, series, areas and legends
' and fills each series' points from its DataSource on DataBind. It draws nothing.
Namespace Global.System.Windows.Forms.DataVisualization.Charting

    ''' <summary>
    ''' Chart holds named collections of titles, series, areas and legends; DataBind fills each
    ''' series' Points from a DataTable or DataView.
    ''' </summary>
    Public Enum SeriesChartType
        Line
        RangeColumn
    End Enum

    Public Enum IntervalAutoMode
        FixedCount
        VariableCount
    End Enum

    Public Enum MarkerStyle
        None
        ''' <summary>
        ''' Circle is 1 here, while in the library's MarkerStyle Square is 1 and Circle 2.
        ''' </summary>
        Circle
    End Enum

    ''' <summary>A list whose items are also found by their Name.</summary>
    Public Class ColeccionConNombre(Of T As {New, IConNombre})
        Inherits System.Collections.ObjectModel.Collection(Of T)

        ''' <summary>
        ''' Duplicate names are accepted here; the library's named collections throw
        ''' ArgumentException for them.
        ''' </summary>
        Public Overloads Function Add(nombre As String) As T
            Dim item As New T
            item.Name = nombre
            Add(item)
            Return item
        End Function

        Default Public Overloads ReadOnly Property Item(nombre As String) As T
            Get
                ' An unknown name throws InvalidOperationException here, not the library's
                ' ArgumentException.
                Return Me.First(Function(x) x.Name = nombre)
            End Get
        End Property
    End Class

    Public Interface IConNombre
        Property Name As String
    End Interface

    Public Class Title
        Implements IConNombre
        Public Property Name As String Implements IConNombre.Name
        Public Property Text As String
        Public Property Font As Font
    End Class

    Public Class TitleCollection
        Inherits ColeccionConNombre(Of Title)

        Public Overloads Function Add(texto As String) As Title
            Dim t = MyBase.Add("Title" & (Count + 1))
            t.Text = texto
            Return t
        End Function
    End Class

    Public Class Legend
        Implements IConNombre
        Public Property Name As String Implements IConNombre.Name
        Public Property Enabled As Boolean = True
    End Class

    Public Class Axis
        Public Property Interval As Double
        Public Property IntervalAutoMode As IntervalAutoMode
        Public Property Minimum As Double = Double.NaN
        Public Property Maximum As Double = Double.NaN
        Public Property Title As String = ""
    End Class

    Public Class ChartArea3DStyle
        Public Property Enable3D As Boolean
    End Class

    Public Class ChartArea
        Implements IConNombre
        Public Property Name As String Implements IConNombre.Name
        Public Property AxisX As New Axis
        Public Property AxisY As New Axis
        Public Property Area3DStyle As New ChartArea3DStyle
        Public Property BackColor As Color
    End Class

    Public Class DataPoint
        Public Property XValue As Double
        Public Property AxisLabel As String = ""
        Public Property YValues As Double()
        Public Property IsEmpty As Boolean
    End Class

    Public Class Series
        Implements IConNombre
        Public Property Name As String Implements IConNombre.Name
        Public Property XValueMember As String = ""
        Public Property YValueMembers As String = ""
        Public Property ChartType As SeriesChartType
        Public Property LegendText As String = ""
        Public Property IsVisibleInLegend As Boolean = True
        Public Property YValuesPerPoint As Integer = 1
        Public Property MarkerStyle As MarkerStyle
        Public Property Enabled As Boolean = True
        Public ReadOnly Property Points As New List(Of DataPoint)
    End Class

    Public Class Chart
        Inherits Control

        Public ReadOnly Property Titles As New TitleCollection
        Public ReadOnly Property Series As New ColeccionConNombre(Of Series)
        Public ReadOnly Property ChartAreas As New ColeccionConNombre(Of ChartArea)
        Public ReadOnly Property Legends As New ColeccionConNombre(Of Legend)
        Public Property DataSource As Object

        ''' <summary>
        ''' One point per row of the DataSource table for each series: the X member gives the label (and the X
        ''' value when it is a number), the comma-separated Y members give the Y values; a row with no Y value
        ''' gives an empty point.
        ''' </summary>
        Public Sub DataBind()
            ' Only a DataTable or DataView is read, while the library also binds other sources
            ' such as object lists.
            Dim tabla As DataTable = If(TypeOf DataSource Is DataView, CType(DataSource, DataView).ToTable(), CType(DataSource, DataTable))
            For Each s In Series
                s.Points.Clear()
                Dim miembros = s.YValueMembers.Split(","c).Select(Function(m) m.Trim()).ToArray()
                For Each fila As DataRow In tabla.Rows
                    Dim p As New DataPoint
                    If s.XValueMember <> "" Then
                        Dim x = fila(s.XValueMember)
                        p.AxisLabel = x.ToString()
                        If IsNumeric(x) Then p.XValue = CDbl(x)
                    End If
                    p.IsEmpty = miembros.Any(Function(m) IsDBNull(fila(m)))
                    p.YValues = miembros.Select(Function(m) If(IsDBNull(fila(m)), 0.0, CDbl(fila(m)))).ToArray()
                    s.Points.Add(p)
                Next
            Next
        End Sub
    End Class

End Namespace
