Public Class NumberList : Implements IDisposable
    Private _list As List(Of Int32)
    Private _minimum As Int32
    Private _maximum As Int32
    Private disposedValue As Boolean

    Sub New()
        _list = New List(Of Int32)
        ' -1 means no value yet, so an empty list reports -1 for both, and for the average.
        _minimum = -1
        _maximum = -1
        disposedValue = False
    End Sub

    Public ReadOnly Property Minimum() As Int32
        Get
            Return _minimum
        End Get
    End Property

    Public ReadOnly Property Maximum() As Int32
        Get
            Return _maximum
        End Get
    End Property

    Public Function Average() As Int32
        Dim total As Int32 = 0
        If _list.Count = 0 Then Return -1
        For Each i As Int32 In _list
            total = total + i
        Next
        ' "/" divides as Double before rounding, e.g. 10, 12 and 13 give 35 / 3 = 11.67, which
        ' becomes 12.
        Return CType(total / _list.Count, Int32)
    End Function

    Public Sub Add(ByVal num As Int32)
        _list.Add(num)

        ' The -1 check lets the first value set the maximum.
        If num > _maximum OrElse _maximum = -1 Then
            _maximum = num
        End If

        If num < _minimum OrElse _minimum = -1 Then
            _minimum = num
        End If
    End Sub

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                _list.Clear()
                ' After disposal the list is Nothing, so Add and Average cannot be used.
                _list = Nothing
            End If
        End If
        ' Later Dispose calls do nothing more.
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
