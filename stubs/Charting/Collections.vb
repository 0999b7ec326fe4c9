' Stand-in for the named elements and their collections of System.Web.UI.DataVisualization.Charting
' (ASP.NET chart control): items are found by index or by name (names are case-sensitive and unique).
Imports System.Collections.ObjectModel

Namespace System.Web.UI.DataVisualization.Charting

    Public MustInherit Class ChartNamedElement
        ''' <summary>
        ''' Name is a plain property in this stub, so renaming an element that is already in a
        ''' collection is not checked against the other names. The ASP.NET chart refuses a name that
        ''' is already taken.
        ''' </summary>
        Public Overridable Property Name As String = ""

        ' The chart shows an element as its type and name, e.g. "Title-Title1".
        Public Overrides Function ToString() As String
            Return Me.GetType().Name & "-" & Name
        End Function
    End Class

    Public Class ChartNamedElementCollection(Of T As {ChartNamedElement, New})
        Inherits Collection(Of T)

        Default Public Overloads ReadOnly Property Item(ByVal name As String) As T
            Get
                Dim i As Integer = IndexOf(name)
                If i < 0 Then Throw New ArgumentException("A chart element with the name '" & name & "' could not be found in the '" & Me.GetType().Name & "'.")
                Return Me(i)
            End Get
        End Property

        Public Overloads Function IndexOf(ByVal name As String) As Integer
            For i As Integer = 0 To Count - 1
                If String.Equals(Me(i).Name, name, StringComparison.Ordinal) Then Return i
            Next
            Return -1
        End Function

        Public Function FindByName(ByVal name As String) As T
            Dim i As Integer = IndexOf(name)
            Return If(i < 0, Nothing, Me(i))
        End Function

        Public Overloads Function Add(ByVal name As String) As T
            Dim e As New T
            e.Name = name
            Add(e)
            Return e
        End Function

        ' An unnamed element gets the first free "<TypeName>N"; a name already taken is refused.
        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As T)
            If item Is Nothing Then Throw New ArgumentNullException("item")
            If String.IsNullOrEmpty(item.Name) Then
                Dim n As Integer = 1
                Do While IndexOf(GetType(T).Name & n) >= 0
                    n += 1
                Loop
                item.Name = GetType(T).Name & n
            ElseIf IndexOf(item.Name) >= 0 Then
                Throw New ArgumentException("A chart element with the name '" & item.Name & "' already exists in the '" & Me.GetType().Name & "'.")
            End If
            MyBase.InsertItem(index, item)
        End Sub
    End Class

    Public Class ChartAreaCollection
        Inherits ChartNamedElementCollection(Of ChartArea)
    End Class

    Public Class SeriesCollection
        Inherits ChartNamedElementCollection(Of Series)
    End Class

    Public Class LegendCollection
        Inherits ChartNamedElementCollection(Of Legend)
    End Class

    Public Class TitleCollection
        Inherits ChartNamedElementCollection(Of Title)
    End Class

End Namespace
