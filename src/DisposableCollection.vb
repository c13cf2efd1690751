''' <summary>
''' Gathers IDisposable objects into one list so they can be released together. DisposeAll disposes
''' each item in insertion order, logging and skipping any exception so one failing item does not
''' stop the rest, then clears the list so a later call does not dispose them again. Dispose goes
''' through DisposeCore, which runs DisposeAll only on its first call, then suppresses finalization.
''' Disposables exposes the live list itself.
''' </summary>
Public Class DisposableCollection
    Inherits ComponentBase
    Implements IDisposable

    Private _disposables As List(Of IDisposable)
    Private _disposed As Boolean

    Public Sub New()
        _disposables = New List(Of IDisposable)
    End Sub

    Public Sub AddDisposable(ByVal item As IDisposable)
        Disposables.Add(item)
    End Sub

    Public Sub AddDisposables(ByVal items As IEnumerable(Of IDisposable))
        Disposables.AddRange(items)
    End Sub

    Public Sub DisposeAll()
        For Each item As IDisposable In Disposables
            Try
                item.Dispose()
            Catch ex As Exception
                GeometryMath.LogError("Failed to dispose item", ex, Me, 5)
            End Try
        Next
        Disposables.Clear()
    End Sub

    Public ReadOnly Property Disposables As List(Of IDisposable)
        Get
            Return _disposables
        End Get
    End Property

    Protected Overridable Sub DisposeCore(ByVal disposing As Boolean)
        If Not _disposed Then
            If disposing Then
                DisposeAll()
            End If
        End If
        _disposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        DisposeCore(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
