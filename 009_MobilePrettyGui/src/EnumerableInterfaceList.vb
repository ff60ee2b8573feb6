' Lets a list of X be enumerated as a sequence of y, so a list of concrete items can be handed out
' as a sequence of another type such as an interface. Storage and all list operations come from
' List(Of X). Both the generic and the non-generic GetEnumerator return the nested enumerator.
' That enumerator walks the list by index and casts each element through Object to y.
Imports System.Collections.ObjectModel

Public Class EnumerableInterfaceList(Of X, y)
    Inherits System.Collections.Generic.List(Of X)
    Implements System.Collections.Generic.IEnumerable(Of y)

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal capacity As Integer)
        MyBase.New(capacity)
    End Sub

    Public Sub New(ByVal collection As System.Collections.Generic.IEnumerable(Of X))
        MyBase.New(collection)
    End Sub

    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of y) Implements System.Collections.Generic.IEnumerable(Of y).GetEnumerator
        Return New EnumerableListEnumerator(Me)
    End Function

    Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return New EnumerableListEnumerator(Me)
    End Function

    ''' <summary>
    ''' Holds a reference to the list rather than a copy, so changes to the list made during
    ''' enumeration are seen directly.
    ''' </summary>
    Public Class EnumerableListEnumerator
        Implements System.Collections.Generic.IEnumerator(Of y)

        Private _entries As System.Collections.Generic.List(Of X) = Nothing
        ''' <summary>
        ''' -1 means the enumerator sits before the first element, so Current returns Nothing until
        ''' MoveNext has succeeded once.
        ''' </summary>
        Private _count As Integer = -1

        Public Sub New(ByVal el As System.Collections.Generic.List(Of X))
            _entries = el
        End Sub

        Public ReadOnly Property Current() As y Implements System.Collections.Generic.IEnumerator(Of y).Current
            Get
                ' If the index is outside the list, Nothing is returned: the default value when y
                ' is a value type.
                If Not _entries Is Nothing AndAlso _count >= 0 AndAlso _count < _entries.Count Then
                    ' The cast happens on each read and throws if an element cannot be converted
                    ' to y.
                    Return CType(CObj(_entries(_count)), y)
                End If
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property Current1() As Object Implements System.Collections.IEnumerator.Current
            Get
                Return Current
            End Get
        End Property

        Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
            ' With 3 items the calls move to indices 0, 1 and 2, and a fourth call returns False
            ' with the index left at 2. An empty list gives False at once, because -1 is not less
            ' than -1.
            If Not _entries Is Nothing AndAlso _count < _entries.Count - 1 Then
                _count += 1
                Return True
            End If
            Return False
        End Function

        Public Sub Reset() Implements System.Collections.IEnumerator.Reset
            ' The next MoveNext starts again at the first element.
            _count = -1
        End Sub

        Private disposedValue As Boolean = False        ' Dient zur Erkennung redundanter Aufrufe

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            ' Only records that Dispose ran; the enumerator has nothing to release.
            Me.disposedValue = True
        End Sub

#Region " IDisposable Support "
        ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
        Public Sub Dispose() Implements System.IDisposable.Dispose
            ' Veranlassen Sie, dass diese Methode nicht geändert wird.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class

End Class
