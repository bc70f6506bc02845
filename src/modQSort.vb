Option Strict Off
Option Explicit On
Module modQsort
    ''' <summary>
    ''' Fills index with 1-based positions into Data so that index(k) names the k-th smallest value;
    ''' Data itself is not reordered. For example, Data = {3, 1, 2} gives index = {2, 3, 1}. index
    ''' must have at least as many elements as Data. An empty Data leaves index untouched.
    ''' </summary>
    Public Sub qsort(ByRef Data() As Double, ByRef index() As Integer)
        '********************************************************************************
        '* This code is an implementation of quick sort that is far more efficient
        '* than the normal qsort implementations.
        '*
        '* The basic algorithm used in qsort was written up by
        '* Jon Louis Bentley and Douglas McIlroy, in "Engineering a Sort Function",
        '* Software-Practice and Experience, Vol 23 (11), Nov 1993, pp 1249-1265,
        '* along with other tricks
        '**********************************************************************************
        Dim j2 As Integer, i As Integer, j As Integer, lind As Integer
        Dim ut As Integer, ln As Integer
        Dim n As Integer, p As Integer, piv As Integer
        Dim a As Double
        Dim m As Integer
        Dim lfirst As Integer, llast As Integer

        ' Intervals of M9 elements or fewer are not partitioned further; the final insertion pass
        ' orders them.
        Const M9 As Double = 9

        'Stack for incomplete partitions
        Dim lstack(31) As Integer
        ' Only the larger side of each split is pushed and the smaller is worked on next, so the
        ' stack depth stays under log2(n). The 31 usable slots (m starts at 1) cover any Integer
        ' element count.
        Dim ustack(31) As Integer

        'store the number of elements
        n = Data.GetUpperBound(0) + 1

        'initialize the stack to the entire array
        m = 0
        ln = n
        ' lind and ln are 1-based interval bounds; every access subtracts 1.
        lind = 1

        'note that the index array corresponds to the data array, but the data array
        'will NOT be altered (this is the homework problem from chap2 of Data Structures)
        For p = 1 To n
            index(p - 1) = p
        Next

        'no need to sort if there are not enough elements
        If n > M9 Then
            Do
                'Chose the pivot element as the value for which half are larger/smaller
                'other methods of chosing the pivot element can improve performance
                'if they are chosen randomly or to avoid the sorted (or nearly sorted) cases
                'of the initial list.
                i = lind
                j = ln
                ' CInt rounds half to even, so (1 + 10) / 2 = 5.5 gives 6 and (2 + 11) / 2 = 6.5
                ' gives 6. Either way the midpoint stays inside [lind, ln].
                j2 = CInt((lind + ln) / 2)
                piv = index(j2 - 1)
                a = Data(piv - 1)

                'now we want to reorder things a bit, to make the algorithm a bit faster
                'reorder so low <= a <= up
                'this is optimized for performance, by doing more array references but
                'being less likely to have to perform swaps, because compares are faster
                'than array references
                If Data(index(lind - 1) - 1) > a Then
                    'Datum[index[up]] < Datum[index[mid]] < Datum[index[low]]
                    index(j2 - 1) = index(lind - 1)
                    index(lind - 1) = piv
                    piv = index(j2 - 1)
                    a = Data(piv - 1)
                End If
                ' After these two steps the values at lind and ln bracket the pivot value a. They
                ' act as sentinels for the scans below.
                If a > Data(index(ln - 1) - 1) Then
                    If Data(index(lind - 1) - 1) > Data(index(ln - 1) - 1) Then
                        index(j2 - 1) = index(lind - 1)
                        index(lind - 1) = index(ln - 1)
                    Else
                        index(j2 - 1) = index(ln - 1)
                    End If
                    index(ln - 1) = piv
                    piv = index(j2 - 1)
                    a = Data(piv - 1)
                End If
                'we now have a list with a low record <= a <= a high record,
                'which we will now use to optimize the sort a bit.

                'now until the pivot reaches or passes the midpoint of the list
                Do
                    'scan up the list looking for things that are >= pivot value
                    'note that we have done a little more optimizatin here, by
                    'introducing a register variable to do all the work, and we
                    'only update the array when a swap is forced.
                    'Empirically, this is twice as fast as the most highly
                    'tuned textbook example of qsort.
                    Do
                        ' No bounds test is needed: Data at ln is >= a, so i stops at ln at the
                        ' latest. Likewise Data at lind is <= a, so j stops at lind.
                        i = i + 1
                    Loop Until Data(index(i - 1) - 1) >= a

                    'now scan down the list looking for things that are <= pivot value
                    Do
                        j = j - 1
                    Loop Until Data(index(j - 1) - 1) <= a

                    'see if we are done with this pass
                    If i < j Then
                        'no, a swap of array indices is necessary
                        ut = index(i - 1)
                        index(i - 1) = index(j - 1)
                        index(j - 1) = ut
                    Else
                        Exit Do
                    End If
                Loop

                'see if we have encountered a new, larger, interval to put on the stack
                'again, this is an optimization, for performance, of similar code in the
                'many textbook versions of quicksort.
                'If we have a long interval that fell completely to the right of our
                'current interval, save it for later and pick up where we left off.
                'if the long interval fell to the left, save until we have finished the
                'right interval.

                If ln - j >= i - lind And i - lind > M9 Then
                    'current window is smaller
                    'right is pushed on
                    m = m + 1
                    ' Push the larger right part and carry on with the left, which is the smaller
                    ' part.
                    lstack(m) = j + 1
                    ustack(m) = ln
                    ln = i - 1
                Else
                    'left is pushed on
                    If i - lind > ln - j And ln - j > M9 Then
                        m = m + 1
                        lstack(m) = lind
                        ustack(m) = i - 1
                        lind = j + 1
                    Else
                        'neither interval is worth keeping, and should be tossed
                        'in the usual case, of course
                        'we will keep one or the other around based on the size of
                        'the intervals.
                        If ln - j > M9 Then
                            lind = j + 1
                        Else
                            If i - lind > M9 Then
                                ln = i - 1
                            Else
                                'popping the stack here
                                'Socially unacceptable, but much cheaper than using a routine
                                If m < 1 Then Exit Do
                                ' The stack being empty (m < 1) is the only exit from the
                                ' partitioning loop.
                                lind = lstack(m)
                                ln = ustack(m)
                                m = m - 1
                            End If
                        End If
                    End If
                End If
            Loop
        End If

        'we now want to do a final insertion sort over the entire array.
        '
        'if we had done it in the qsort() loop above, it would have ended up looking a lot
        'like insertion sort: constantly juggling minor parts of the array trying to
        'find the exact position for one datum, which always belonged between two
        'others.

        'the thing to realize is that the general case of
        'insertion sort does a lot of unnecessary work, which make it a dog on large arrays.
        '
        'On small arrays, or on almost-sorted arrays,
        'it is, of course the method of choice.
        '
        'this is because of what insertion sort does when the input is NOT almost sorted.
        'It is forced to ripple items down, one by one, across regions of the data set that
        'are not correctly ordered with respect to each other.
        'As the array gets larger, it takes increasingly large amounts of time to accomplish this.
        '
        'if you do the sort second, after qsort has arranged things so that it' s impossible
        'to have a disordered region larger than 8, then insertion sort goes screaming
        'through the array in a single pass, doing almost optimal work.

        lfirst = 1
        ' This pass runs over the whole array, both for n <= 9 where no partitioning happened and
        ' to finish the small intervals left behind.
        llast = n
        For p = lfirst + 1 To llast
            'a small number of tests are made per call, maybe 2 or 3 array references
            'and maybe 1 or 2 compares, which chew up the pipeline anyway.
            piv = index(p - 1)
            ' When no smaller entry is found, the loop ends with j = lfirst - 1 = 0, so piv lands
            ' in index(0). The >= test leaves equal values in their current order.
            For j = p - 1 To lfirst Step -1
                'move larger entries up until the place for this datum is found
                If (Data(piv - 1) >= Data(index(j - 1) - 1)) Then
                    Exit For
                Else
                    index(j) = index(j - 1)
                End If
            Next j
            index(j) = piv
        Next p
    End Sub

End Module
