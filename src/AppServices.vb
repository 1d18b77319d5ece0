''' <summary>
''' Offers two independent helpers: a pause gate that threads block on while paused, and a
''' disjoint-set structure grouping integer indices. The gate starts open, so Wait returns
''' immediately until Pause closes it, and Resume releases all waiting threads.
''' </summary>
Public NotInheritable Class PauseController
    Implements IDisposable

    Private ReadOnly _gate As New Threading.ManualResetEventSlim(True)

    Public ReadOnly Property IsPaused As Boolean
        Get
            Return Not _gate.IsSet
        End Get
    End Property

    Public Sub Pause()
        _gate.Reset()
    End Sub

    Public Sub [Resume]()
        _gate.Set()
    End Sub

    ''' <summary>
    ''' Blocks while paused; throws OperationCanceledException if the token is cancelled first.
    ''' </summary>
    Public Sub Wait(cancellationToken As Threading.CancellationToken)
        _gate.Wait(cancellationToken)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _gate.Dispose()
    End Sub
End Class

Friend NotInheritable Class UnionFind
    Private ReadOnly _parent() As Integer
    Private ReadOnly _rank() As Integer

    ''' <summary>
    ''' Each index starts as its own root, so valid indices run from 0 to count - 1.
    ''' </summary>
    Public Sub New(count As Integer)
        ReDim _parent(count - 1)
        ReDim _rank(count - 1)
        For i = 0 To count - 1
            _parent(i) = i
        Next
    End Sub

    Public Function Find(index As Integer) As Integer
        If _parent(index) <> index Then
            ' Path compression points each visited node straight at its root, shortening later
            ' lookups.
            _parent(index) = Find(_parent(index))
        End If
        Return _parent(index)
    End Function

    Public Sub Union(a As Integer, b As Integer)
        Dim rootA = Find(a)
        Dim rootB = Find(b)
        If rootA = rootB Then Return
        If _rank(rootA) < _rank(rootB) Then
            _parent(rootA) = rootB
        ElseIf _rank(rootA) > _rank(rootB) Then
            _parent(rootB) = rootA
        Else
            ' With equal ranks the merged tree grows one level taller, so only this branch raises
            ' the rank.
            _parent(rootB) = rootA
            _rank(rootA) += 1
        End If
    End Sub
End Class
