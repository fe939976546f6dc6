Option Explicit On
Option Infer On

Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.Runtime.CompilerServices
Imports System.Threading.Tasks

''' <summary>
''' Iterator functions here run only when their result is enumerated, so any argument check inside
''' them fires at the first MoveNext, not at the call.
''' </summary>
Public Module IEnumerableExtensions

  ''' <summary>
  ''' One element with its zero-based position; for a single-element source IsFirst and IsLast are
  ''' both true.
  ''' </summary>
  Public Structure IterationElement(Of T)
    Public Property Index As Integer
    Public Property IsFirst As Boolean
    Public Property IsLast As Boolean
    Public Property Value As T

    Public Sub New(index As Integer, value As T, isFirst As Boolean, isLast As Boolean)
      Me.Index = index
      Me.IsFirst = isFirst
      Me.IsLast = isLast
      Me.Value = value
    End Sub
  End Structure

  ''' <summary>
  ''' Split the enumerable into batches of a specified size Cautions: Not intended to use in LINQ query(eg. untrusted source)
  ''' </summary>
  ''' <typeparam name="T">The type of values in the source collection</typeparam>
  ''' <param name="collection">The generic source collection</param>
  ''' <param name="batchSize">The size of the batches to seperate the collection into</param>
  ''' <returns>The seperated collections as a match of the specified size</returns>
  <Extension()> Iterator Function Batch(Of T)(collection As IEnumerable(Of T), batchSize As Integer) As IEnumerable(Of IEnumerable(Of T))
    ' A negative size throws here on first enumeration; a size of zero never equals the count
    ' below, so every item lands in one batch.
    Dim nextBatch As List(Of T) = New List(Of T)(batchSize)
    For Each item In collection
      nextBatch.Add(item)
      If nextBatch.Count = batchSize Then
        Yield nextBatch
        ' A fresh list after each yield keeps batches already handed out from changing.
        nextBatch = New List(Of T)(batchSize)
      End If
    Next

    ' The remainder becomes a shorter final batch; an empty source yields no batch.
    If nextBatch.Count > 0 Then
      Yield nextBatch
    End If
  End Function

  ''' <summary>
  ''' Split the enumerable into batches of a specified size to batch does not repeat same element in the same batch
  ''' Note:If duplicated element cannot be merged in to that batch, the enumerator might stop advancing, and the batch output might messed up
  ''' </summary>
  ''' <typeparam name="T">The type of values in the source collection</typeparam>
  ''' <param name="collection">The generic source collection</param>
  ''' <param name="size">The size of the batches to seperate the collection into</param>
  ''' <returns>The seperated collections as a match of the specified size</returns>
  <Extension()> Iterator Function BatchByNonRepeatingPartition(Of T)(collection As IEnumerable(Of T), size As Integer) As IEnumerable(Of IEnumerable(Of T))
    Dim currentBatch As HashSet(Of T) = New HashSet(Of T)(size)
    ' The whole source is read into the queue before the first batch is yielded.
    Dim buffer As Queue(Of T) = New Queue(Of T)(collection)
    ' Capping at the item count lets a short source close its batch; 3 items with size 10 give a
    ' limit of 3.
    Dim batchSize = Math.Min(buffer.Count, size)
    While buffer.Any()
      Dim lastItem = buffer.Dequeue()

      ' A repeat of an item already in this batch goes to the back of the queue instead of being
      ' added.
      If Not currentBatch.Add(lastItem) Then
        ' With fewer than batchSize items left and no other copy waiting, the batch closes so
        ' the repeat can start the next one.
        If (buffer.Count < batchSize AndAlso (buffer.Any(Function(a) a.Equals(lastItem)) = False)) Then
          buffer.Enqueue(lastItem)
          Yield currentBatch.ToArray()
          currentBatch.Clear()
          Continue While
        End If

        buffer.Enqueue(lastItem)

        ' Distinct waiting items not yet in this batch; while any remain, scanning continues
        ' before the batch closes.
        Dim remainingCount = buffer.Except(currentBatch).Count
        If remainingCount + buffer.Where(Function(l) lastItem.Equals(l)).Count <= batchSize Then
          If remainingCount > 0 Then
            Continue While
          End If

          Yield currentBatch.ToArray()
          currentBatch.Clear()
          Continue While
        End If
      End If

      If currentBatch.Count = batchSize Then
        Yield currentBatch.ToArray()
        currentBatch.Clear()
      End If
    End While

    If currentBatch.Any() Then
      Yield currentBatch.ToArray()
    End If
  End Function

  ''' <summary>
  ''' Expose the items of the source object with additional fields about the moment-to-moment iteration
  ''' </summary>
  ''' <typeparam name="T">The type of the values in the source collection</typeparam>
  ''' <param name="source">The generic source collection to expose the first and last, item index, etc</param>
  ''' <returns>An Iteration of generic type T</returns>
  <Extension()> Iterator Function Detailed(Of T)(source As IEnumerable(Of T)) As IEnumerable(Of IterationElement(Of T))
    If (source Is Nothing) Then
      Throw New ArgumentNullException(NameOf(source))
    End If
    Using e = source.GetEnumerator()
      Dim isFirst = True
      Dim hasNext = e.MoveNext()
      Dim index = 0
      While hasNext
        Dim current = e.Current
        ' Reading one ahead makes IsLast known when the current element is yielded; an empty
        ' source yields nothing.
        hasNext = e.MoveNext()
        Yield New IterationElement(Of T)(index, current, isFirst, hasNext = False)
        isFirst = False
        index += 1
      End While
    End Using
  End Function

  ''' <summary>
  ''' func still runs on the first item that fails the predicate, but that item is not yielded and
  ''' nothing after it is read.
  ''' </summary>
  <Extension()> Iterator Function TakeWhileAggregate(Of TSource, TAccumulate)(source As IEnumerable(Of TSource), seed As TAccumulate, func As Func(Of TAccumulate, TSource, TAccumulate), predicate As Func(Of TAccumulate, Boolean)) As IEnumerable(Of TSource)
    Dim accumulator As TAccumulate = seed
    For Each item In source
      accumulator = func(accumulator, item)
      If predicate(accumulator) Then
        Yield item
      Else
        Exit For
      End If
    Next
  End Function

  Private Iterator Function FetchInRange(Of T)(collection As IEnumerable(Of T), characterLimit As Integer, separationLength As Integer, separator As String) As IEnumerable(Of String)
    Dim results As New List(Of String)
    Dim currentValues As New List(Of String)
    ' Starting below zero means the first value of each chunk is not charged a separator.
    Dim currentLength As Integer = 0 - separationLength
    For Each item In collection
      Dim value As String = item.ToString()
      Dim valueLength As Integer = value.Length + separationLength
      currentLength += valueLength
      currentValues.Add(value)
      ' A chunk closes only after passing the limit, so it keeps the value that crossed it:
      ' limit 5 with "ab","cd","ef" gives "ab,cd,ef", 8 characters.
      If currentLength > characterLimit Then
        results.AsEnumerable()
        currentLength = 0 - separationLength
        Yield String.Join(separator, currentValues)
        currentValues = New List(Of String)
      End If
    Next
    ' A last chunk is always yielded, an empty string for an empty source or when the last value
    ' closed a chunk.
    Yield String.Join(separator, currentValues)
  End Function

  ''' <summary>
  ''' Join the values of the IENumerable using the separator, but only return up to the character limit provided.
  ''' </summary>
  <Extension()> Function Join(Of T)(collection As IEnumerable(Of T), characterLimit As Integer, Optional separator As String = ",") As IEnumerable(Of String)
    Return FetchInRange(collection, characterLimit, separator.Length, separator)
  End Function

  ''' <summary>
  ''' Return the values of the enumerable until the total value length combined is over the maxLengthExclusive.  The valueLength is incremeted by the value's length and the provided separatorLength
  ''' </summary>
  <Extension()> Public Function JoinableValues(values As IEnumerable(Of String), separatorLength As Integer, maxLengthExclusive As Integer) As IEnumerable(Of String)
    ' The total lives in the lambda and is not reset if the result is enumerated again.
    Dim valueLength As Integer = 0

    Return values.TakeWhile(Function(value)
                              ' Every value, the first included, is charged a separator: with 1
                              ' and 10, "abc","de","fgh" total 4, 7, 11, so two are returned.
                              valueLength += value.Length + separatorLength
                              Return valueLength < maxLengthExclusive
                            End Function)
  End Function

  <Extension()>
  Public Function ForEachAsyncForVbNet(Of T)(source As IEnumerable(Of T), dop As Integer, body As Func(Of T, Task)) As Task
    ' Each partition runs its items one at a time, so at most dop bodies run at once; a failing
    ' body ends only its partition and faults the returned task.
    Return Task.WhenAll(
        Partitioner.Create(source).GetPartitions(dop).Select(Function(partition) Task.Run(
            Async Function()
              Using partition
                While partition.MoveNext()
                  Await body(partition.Current)
                End While
              End Using
            End Function)))
  End Function
End Module
