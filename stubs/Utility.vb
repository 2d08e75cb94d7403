' Stand-in for the maker's shared library (NorthernApex.Utility): a bounded thread-safe queue,
' big-endian byte reading and writing, and the small array helpers this program calls.
Namespace NorthernApex.Utility
    Public Class BlockingQueue(Of T)
        Private ReadOnly mItems As New LinkedList(Of T)
        Private ReadOnly mCapacity As Integer
        Private ReadOnly mNotEmpty As New ManualResetEvent(False)

        Public Sub New(ByVal Capacity As Integer)
            mCapacity = Capacity
        End Sub

        ''' <summary>Adds at the back; False when the queue is full.</summary>
        Public Function Enqueue(ByVal Item As T) As Boolean
            Return Enqueue(Item, False)
        End Function

        ''' <summary>AheadOfOthers puts the item in front of those already waiting.</summary>
        Public Function Enqueue(ByVal Item As T, ByVal AheadOfOthers As Boolean) As Boolean
            SyncLock mItems
                If mItems.Count >= mCapacity Then Return False
                If AheadOfOthers Then mItems.AddFirst(Item) Else mItems.AddLast(Item)
                mNotEmpty.Set()
            End SyncLock
            Return True
        End Function

        ''' <summary>Takes the front item, waiting for one when the queue is empty.</summary>
        Public Function Dequeue() As T
            Do
                SyncLock mItems
                    If mItems.Count > 0 Then
                        Dim Item As T = mItems.First.Value
                        mItems.RemoveFirst()
                        If mItems.Count = 0 Then mNotEmpty.Reset()
                        Return Item
                    End If
                End SyncLock
                mNotEmpty.WaitOne()
            Loop
        End Function

        Public ReadOnly Property IsEmpty As Boolean
            Get
                SyncLock mItems
                    Return mItems.Count = 0
                End SyncLock
            End Get
        End Property

        ''' <summary>Signalled while the queue holds an item.</summary>
        Public ReadOnly Property NotEmptyEvent As WaitHandle
            Get
                Return mNotEmpty
            End Get
        End Property

        Public ReadOnly Property WaitHandle As WaitHandle
            Get
                Return mNotEmpty
            End Get
        End Property
    End Class

    ''' <summary>Reads values most significant byte first.</summary>
    Public Class ByteReader
        Private ReadOnly mData() As Byte
        Private mPos As Integer

        Public Sub New(ByVal Data() As Byte)
            mData = Data
        End Sub

        Public Function ReadUInt32() As UInteger
            Dim Value As UInteger = 0
            For i As Integer = 0 To 3
                Value = (Value << 8) Or mData(mPos + i)
            Next
            mPos += 4
            Return Value
        End Function
    End Class

    ''' <summary>Writes values most significant byte first.</summary>
    Public Class ByteWriter
        Private ReadOnly mBytes As New List(Of Byte)

        Public Sub Write(ByVal Words As List(Of UShort))
            For Each Word As UShort In Words
                mBytes.Add(CByte(Word >> 8))
                mBytes.Add(CByte(Word And &HFF))
            Next
        End Sub

        Public Function ToBytes() As Byte()
            Return mBytes.ToArray()
        End Function
    End Class

    Public NotInheritable Class ArrayEx
        ''' <summary>Each item as hex (4 digits for a UShort), joined by Separator, each inside Wrap.</summary>
        Public Shared Function AsString(ByVal Items As UShort(), ByVal Separator As String, ByVal Wrap As String) As String
            Dim Parts As New List(Of String)
            For Each Item As UShort In Items
                Parts.Add(Wrap & Item.ToString("X4") & Wrap)
            Next
            Return String.Join(Separator, Parts)
        End Function
    End Class

    Public NotInheritable Class ByteArray
        Public Shared Function IsEmpty(ByVal Words As UShort()) As Boolean
            Return Words Is Nothing OrElse Words.Length = 0
        End Function
    End Class

    Public NotInheritable Class UTracer
        ''' <summary>Stops in an attached debugger; does nothing otherwise.</summary>
        Public Shared Sub Break()
            If Debugger.IsAttached Then Debugger.Break()
        End Sub
    End Class
End Namespace
