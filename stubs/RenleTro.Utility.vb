' Stand-in for the maker's library RenleTro.Utility (not available): BlockingQueue(Of T), the
' ArrayEx extensions and Str, with only the members that the built files of 001 and 003 call.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Threading

Namespace RenleTro.Utility

    ''' <summary>
    ''' Thread-safe FIFO queue holding at most Capacity items. Enqueue waits while it is full and
    ''' Dequeue while it is empty; WaitDequeue is set while items wait.
    ''' </summary>
    Public Class BlockingQueue(Of T)

        Private ReadOnly mItems As New Queue(Of T)
        Private ReadOnly mCapacity As Integer
        Private ReadOnly mItemsWaiting As New ManualResetEvent(False)

        Public Sub New(ByVal Capacity As Integer)
            mCapacity = Capacity
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                SyncLock mItems
                    Return mItems.Count
                End SyncLock
            End Get
        End Property

        Public ReadOnly Property IsFull() As Boolean
            Get
                Return Count >= mCapacity
            End Get
        End Property

        Public ReadOnly Property IsEmpty() As Boolean
            Get
                Return Count = 0
            End Get
        End Property

        ''' <summary>Signalled while the queue holds items.</summary>
        Public ReadOnly Property WaitDequeue() As WaitHandle
            Get
                Return mItemsWaiting
            End Get
        End Property

        Public Sub Enqueue(ByVal Item As T)
            SyncLock mItems
                While mItems.Count >= mCapacity
                    Monitor.Wait(mItems)
                End While
                Add(Item)
            End SyncLock
        End Sub

        ''' <summary>Adds Item unless the queue is full; False when full.</summary>
        Public Function TryEnqueue(ByVal Item As T) As Boolean
            SyncLock mItems
                If mItems.Count >= mCapacity Then Return False
                Add(Item)
                Return True
            End SyncLock
        End Function

        Public Function Dequeue() As T
            SyncLock mItems
                While mItems.Count = 0
                    Monitor.Wait(mItems)
                End While
                Dim item As T = mItems.Dequeue()
                If mItems.Count = 0 Then mItemsWaiting.Reset()
                Monitor.PulseAll(mItems)
                Return item
            End SyncLock
        End Function

        ''' <summary>The oldest item, left in the queue. Throws InvalidOperationException when empty.</summary>
        Public Function Peek() As T
            SyncLock mItems
                Return mItems.Peek()
            End SyncLock
        End Function

        ' Called with the lock held.
        Private Sub Add(ByVal Item As T)
            mItems.Enqueue(Item)
            mItemsWaiting.Set()
            Monitor.PulseAll(mItems)
        End Sub

    End Class

    Public Module ArrayEx

        ''' <summary>Length elements of Source, from index Start on.</summary>
        <Extension()>
        Public Function GetSubset(Of T)(ByVal Source() As T, ByVal Start As Integer, ByVal Length As Integer) As T()
            Dim result(Length - 1) As T
            Array.Copy(Source, Start, result, 0, Length)
            Return result
        End Function

        ''' <summary>Each word in Format (default four hex digits), joined by Separator.</summary>
        <Extension()>
        Public Function AsString(ByVal Values() As UShort, Optional ByVal Format As String = "X4", Optional ByVal Separator As String = "") As String
            Return String.Join(Separator, Array.ConvertAll(Values, Function(v) v.ToString(Format, CultureInfo.InvariantCulture)))
        End Function

        ''' <summary>Each byte in Format (default two hex digits), joined by Separator.</summary>
        <Extension()>
        Public Function AsString(ByVal Values() As Byte, Optional ByVal Format As String = "X2", Optional ByVal Separator As String = "") As String
            Return String.Join(Separator, Array.ConvertAll(Values, Function(v) v.ToString(Format, CultureInfo.InvariantCulture)))
        End Function

    End Module

    Public NotInheritable Class Str

        Private Sub New()
        End Sub

        ''' <summary>String.Format under another name.</summary>
        Public Shared Function Printf(ByVal Format As String, ByVal ParamArray Args() As Object) As String
            Return String.Format(Format, Args)
        End Function

    End Class

End Namespace
