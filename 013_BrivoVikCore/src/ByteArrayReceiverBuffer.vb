''' <summary>
''' Collects incoming byte chunks and splits them into packages that are separated by a delimiter
''' sequence. Bytes after the last delimiter stay buffered for later calls. ReceiveData adds to the
''' buffer and then repeatedly cuts packages at positions found by GetIndexOfDelimeter.
''' </summary>
Public Class ByteArrayReceiverBuffer
    Private myDelimiter As Byte()
    Private myBuffer As New List(Of Byte)

    Public Sub New(aDelimiter As Byte)
        myDelimiter = New List(Of Byte) From {aDelimiter}.ToArray
    End Sub

    Public Sub New(aDelimiter As Byte())
        myDelimiter = aDelimiter
    End Sub

    Public Function ReceiveData(aData As Byte()) As List(Of Byte())
        myBuffer.AddRange(aData)

        Dim myIndex As Integer = GetIndexOfDelimeter(myBuffer)

        ' Delimiters at the start of the buffer are thrown away, so no empty package is returned.
        Do While myIndex = 0 AndAlso myBuffer.Count >= 1
            myBuffer.RemoveRange(0, myDelimiter.Length)
            myIndex = GetIndexOfDelimeter(myBuffer)
        Loop

        Dim myPackages As New List(Of Byte())
        Do While myIndex > 0
            ' With delimiter {10} and buffer {1,2,10,3}, index 2 gives package {1,2} and leaves
            ' {3} buffered.
            Dim myTempPackage = myBuffer.Take(myIndex).ToList
            myBuffer.RemoveRange(0, myIndex + myDelimiter.Length)
            myIndex = GetIndexOfDelimeter(myBuffer)
            myPackages.Add(myTempPackage.ToArray)

            ' Back-to-back delimiters are skipped here, which also avoids empty packages.
            Do While myIndex = 0 AndAlso myBuffer.Count >= myDelimiter.Length
                'weird edge case...
                myBuffer.RemoveRange(0, myDelimiter.Length)
                myIndex = GetIndexOfDelimeter(myBuffer)
            Loop
        Loop
        Return myPackages
    End Function

    Private Function GetIndexOfDelimeter(aData As List(Of Byte)) As Integer
        ' Scanning stops at the last position where a whole delimiter still fits. The function
        ' returns the start of the first full match, or -1 if there is none.
        For i = 0 To aData.Count - myDelimiter.Length
            If aData(i) = myDelimiter(0) Then
                If myDelimiter.Length = 1 Then Return i
                For j = 1 To myDelimiter.Length - 1
                    If aData(i + j) = myDelimiter(j) Then
                        If j = myDelimiter.Length - 1 Then Return i
                    Else
                        Exit For
                    End If
                Next
            End If
        Next

        Return -1
    End Function
End Class
