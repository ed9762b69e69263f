' Builds a chain of reduced copies of a time series with three acceleration channels, then picks
' one copy for drawing based on how many samples fall on each pixel of the visible time range.
' Each level is made from the level before it. Every group of four entries becomes two: the
' group's minimum and maximum for each channel, and the group's first and last time for the time
' list, so peaks survive the reduction. dalvirix_DownSample_Time must run after the full lists are
' filled and before dalvirix_CreateVBO_Time, which reads the levels through the class fields and
' hands one set to Create_VBO_Time. Get_Index_of_Time and Get_Index_of_Freq are bisection searches
' that map a value to a list index.
Partial Public Class Form1
    Inherits Form

#Region "Visible Area Preparing_Time"

    ''' <summary>
    ''' Rebuilds the eleven reduced levels, 1_4 through 1_4096, each from the level just below it,
    ''' so they must be built in this order. For a full list of N entries, level 1_K holds about
    ''' 2N/K entries, and each min/max pair in it stands for K full samples.
    ''' </summary>
    Public Sub dalvirix_DownSample_Time()
        ' With 1024 entries or fewer it returns before clearing anything, so every level list
        ' keeps what it held from an earlier call.
        If dalvirix_Data_Time_Full.Count <= 1024 Then
            Exit Sub
        End If
        ' Group size used for every level: four entries in, two entries out.
        Dim iStep As Integer = 4
        ' Each level is cleared first because Create_DownsampleData_Step4 only appends to its
        ' destination.
        dalvirix_Data_Time_1_4.Clear()
        dalvirix_Data_AccX_1_4.Clear()
        dalvirix_Data_AccY_1_4.Clear()
        dalvirix_Data_AccZ_1_4.Clear()
        ' Half the source count plus two covers the two entries added per group of four, so the
        ' lists need not grow while filling. The channel lists reuse the time list's capacity.
        dalvirix_Data_Time_1_4.Capacity = dalvirix_Data_Time_Full.Count \ 2 + 2
        dalvirix_Data_AccX_1_4.Capacity = dalvirix_Data_Time_1_4.Capacity
        dalvirix_Data_AccY_1_4.Capacity = dalvirix_Data_Time_1_4.Capacity
        dalvirix_Data_AccZ_1_4.Capacity = dalvirix_Data_Time_1_4.Capacity
        ' The time list gets the first and last time of each group, beside the min and max the
        ' channel lists get for that group. When time and channel lists have the same length,
        ' index k in each refers to the same span. Example: the group t0..t3 contributes t0 then
        ' t3.
        For i As Integer = 0 To dalvirix_Data_Time_Full.Count - iStep - 1 Step iStep
            dalvirix_Data_Time_1_4.Add(dalvirix_Data_Time_Full(i))
            dalvirix_Data_Time_1_4.Add(dalvirix_Data_Time_Full(i + iStep - 1))
        Next
        ' A channel shorter than one group is skipped, and its level list stays empty after the
        ' clear.
        If dalvirix_Data_AccX_Full.Count >= iStep Then
            Create_DownsampleData_Step4(dalvirix_Data_AccX_Full, dalvirix_Data_AccX_1_4)
        End If
        If dalvirix_Data_AccY_Full.Count >= iStep Then
            Create_DownsampleData_Step4(dalvirix_Data_AccY_Full, dalvirix_Data_AccY_1_4)
        End If
        If dalvirix_Data_AccZ_Full.Count >= iStep Then
            Create_DownsampleData_Step4(dalvirix_Data_AccZ_Full, dalvirix_Data_AccZ_1_4)
        End If

        ' The second level is built from 1_4, not from the full data. A group of four 1_4 entries
        ' is two min/max pairs, so its min and max are those of eight full samples, and entries i
        ' and i+3 are the first and last time of those eight.
        dalvirix_Data_Time_1_8.Clear()
        dalvirix_Data_AccX_1_8.Clear()
        dalvirix_Data_AccY_1_8.Clear()
        dalvirix_Data_AccZ_1_8.Clear()
        dalvirix_Data_Time_1_8.Capacity = dalvirix_Data_Time_1_4.Count \ 2 + 2
        dalvirix_Data_AccX_1_8.Capacity = dalvirix_Data_Time_1_8.Capacity
        dalvirix_Data_AccY_1_8.Capacity = dalvirix_Data_Time_1_8.Capacity
        dalvirix_Data_AccZ_1_8.Capacity = dalvirix_Data_Time_1_8.Capacity
        For i As Integer = 0 To dalvirix_Data_Time_1_4.Count - iStep - 1 Step iStep
            dalvirix_Data_Time_1_8.Add(dalvirix_Data_Time_1_4(i))
            dalvirix_Data_Time_1_8.Add(dalvirix_Data_Time_1_4(i + iStep - 1))
        Next
        ' Same per-channel guard as the first level, now measured on the 1_4 lists.
        If dalvirix_Data_AccX_1_4.Count >= iStep Then
            Create_DownsampleData_Step4(dalvirix_Data_AccX_1_4, dalvirix_Data_AccX_1_8)
        End If
        If dalvirix_Data_AccY_1_4.Count >= iStep Then
            Create_DownsampleData_Step4(dalvirix_Data_AccY_1_4, dalvirix_Data_AccY_1_8)
        End If
        If dalvirix_Data_AccZ_1_4.Count >= iStep Then
            Create_DownsampleData_Step4(dalvirix_Data_AccZ_1_4, dalvirix_Data_AccZ_1_8)
        End If

        ' Built from 1_8; each resulting pair covers 16 full samples, and the level has about an
        ' eighth of the full count.
        dalvirix_Data_Time_1_16.Clear()
        dalvirix_Data_AccX_1_16.Clear()
        dalvirix_Data_AccY_1_16.Clear()
        dalvirix_Data_AccZ_1_16.Clear()
        dalvirix_Data_Time_1_16.Capacity = dalvirix_Data_Time_1_8.Count \ 2 + 2
        dalvirix_Data_AccX_1_16.Capacity = dalvirix_Data_Time_1_16.Capacity
        dalvirix_Data_AccY_1_16.Capacity = dalvirix_Data_Time_1_16.Capacity
        dalvirix_Data_AccZ_1_16.Capacity = dalvirix_Data_Time_1_16.Capacity
        For i As Integer = 0 To dalvirix_Data_Time_1_8.Count - iStep - 1 Step iStep
            dalvirix_Data_Time_1_16.Add(dalvirix_Data_Time_1_8(i))
            dalvirix_Data_Time_1_16.Add(dalvirix_Data_Time_1_8(i + iStep - 1))
        Next
        If dalvirix_Data_AccX_1_8.Count >= iStep Then
            Create_DownsampleData_Step4(dalvirix_Data_AccX_1_8, dalvirix_Data_AccX_1_16)
        End If
        If dalvirix_Data_AccY_1_8.Count >= iStep Then
            Create_DownsampleData_Step4(dalvirix_Data_AccY_1_8, dalvirix_Data_AccY_1_16)
        End If
        If dalvirix_Data_AccZ_1_8.Count >= iStep Then
            Create_DownsampleData_Step4(dalvirix_Data_AccZ_1_8, dalvirix_Data_AccZ_1_16)
        End If

        ' Built from 1_16; each pair covers 32 full samples.
        dalvirix_Data_Time_1_32.Clear()
        dalvirix_Data_AccX_1_32.Clear()
        dalvirix_Data_AccY_1_32.Clear()
        dalvirix_Data_AccZ_1_32.Clear()
        dalvirix_Data_Time_1_32.Capacity = dalvirix_Data_Time_1_16.Count \ 2 + 2
        dalvirix_Data_AccX_1_32.Capacity = dalvirix_Data_Time_1_32.Capacity
        dalvirix_Data_AccY_1_32.Capacity = dalvirix_Data_Time_1_32.Capacity
        dalvirix_Data_AccZ_1_32.Capacity = dalvirix_Data_Time_1_32.Capacity
        For i As Integer = 0 To dalvirix_Data_Time_1_16.Count - iStep - 1 Step iStep
            dalvirix_Data_Time_1_32.Add(dalvirix_Data_Time_1_16(i))
            dalvirix_Data_Time_1_32.Add(dalvirix_Data_Time_1_16(i + iStep - 1))
        Next
        If dalvirix_Data_AccX_1_16.Count >= iStep Then
            Create_DownsampleData_Step4(dalvirix_Data_AccX_1_16, dalvirix_Data_AccX_1_32)
        End If
        If dalvirix_Data_AccY_1_16.Count >= iStep Then
            Create_DownsampleData_Step4(dalvirix_Data_AccY_1_16, dalvirix_Data_AccY_1_32)
        End If
        If dalvirix_Data_AccZ_1_16.Count >= iStep Then
            Create_DownsampleData_Step4(dalvirix_Data_AccZ_1_16, dalvirix_Data_AccZ_1_32)
        End If

        dalvirix_Data_Time_1_64.Clear()
        dalvirix_Data_AccX_1_64.Clear()
        dalvirix_Data_AccY_1_64.Clear()
        dalvirix_Data_AccZ_1_64.Clear()
        dalvirix_Data_Time_1_64.Capacity = dalvirix_Data_Time_1_32.Count \ 2 + 2
        dalvirix_Data_AccX_1_64.Capacity = dalvirix_Data_Time_1_64.Capacity
        dalvirix_Data_AccY_1_64.Capacity = dalvirix_Data_Time_1_64.Capacity
        dalvirix_Data_AccZ_1_64.Capacity = dalvirix_Data_Time_1_64.Capacity
        For i As Integer = 0 To dalvirix_Data_Time_1_32.Count - iStep - 1 Step iStep
            dalvirix_Data_Time_1_64.Add(dalvirix_Data_Time_1_32(i))
            dalvirix_Data_Time_1_64.Add(dalvirix_Data_Time_1_32(i + iStep - 1))
        Next
        If dalvirix_Data_AccX_1_32.Count >= iStep Then
            Create_DownsampleData_Step4(dalvirix_Data_AccX_1_32, dalvirix_Data_AccX_1_64)
        End If
        If dalvirix_Data_AccY_1_32.Count >= iStep Then
            Create_DownsampleData_Step4(dalvirix_Data_AccY_1_32, dalvirix_Data_AccY_1_64)
        End If
        If dalvirix_Data_AccZ_1_32.Count >= iStep Then
            Create_DownsampleData_Step4(dalvirix_Data_AccZ_1_32, dalvirix_Data_AccZ_1_64)
        End If

        ' Built from 1_64; each pair covers 128 full samples.
        dalvirix_Data_Time_1_128.Clear()
        dalvirix_Data_AccX_1_128.Clear()
        dalvirix_Data_AccY_1_128.Clear()
        dalvirix_Data_AccZ_1_128.Clear()
        dalvirix_Data_Time_1_128.Capacity = dalvirix_Data_Time_1_64.Count \ 2 + 2
        dalvirix_Data_AccX_1_128.Capacity = dalvirix_Data_Time_1_128.Capacity
        dalvirix_Data_AccY_1_128.Capacity = dalvirix_Data_Time_1_128.Capacity
        dalvirix_Data_AccZ_1_128.Capacity = dalvirix_Data_Time_1_128.Capacity
        For i As Integer = 0 To dalvirix_Data_Time_1_64.Count - iStep - 1 Step iStep
            dalvirix_Data_Time_1_128.Add(dalvirix_Data_Time_1_64(i))
            dalvirix_Data_Time_1_128.Add(dalvirix_Data_Time_1_64(i + iStep - 1))
        Next
        If dalvirix_Data_AccX_1_64.Count >= iStep Then
            Create_DownsampleData_Step4(dalvirix_Data_AccX_1_64, dalvirix_Data_AccX_1_128)
        End If
        If dalvirix_Data_AccY_1_64.Count >= iStep Then
            Create_DownsampleData_Step4(dalvirix_Data_AccY_1_64, dalvirix_Data_AccY_1_128)
        End If
        If dalvirix_Data_AccZ_1_64.Count >= iStep Then
            Create_DownsampleData_Step4(dalvirix_Data_AccZ_1_64, dalvirix_Data_AccZ_1_128)
        End If

        dalvirix_Data_Time_1_256.Clear()
        dalvirix_Data_AccX_1_256.Clear()
        dalvirix_Data_AccY_1_256.Clear()
        dalvirix_Data_AccZ_1_256.Clear()
        dalvirix_Data_Time_1_256.Capacity = dalvirix_Data_Time_1_128.Count \ 2 + 2
        dalvirix_Data_AccX_1_256.Capacity = dalvirix_Data_Time_1_256.Capacity
        dalvirix_Data_AccY_1_256.Capacity = dalvirix_Data_Time_1_256.Capacity
        dalvirix_Data_AccZ_1_256.Capacity = dalvirix_Data_Time_1_256.Capacity
        For i As Integer = 0 To dalvirix_Data_Time_1_128.Count - iStep - 1 Step iStep
            dalvirix_Data_Time_1_256.Add(dalvirix_Data_Time_1_128(i))
            dalvirix_Data_Time_1_256.Add(dalvirix_Data_Time_1_128(i + iStep - 1))
        Next
        If dalvirix_Data_AccX_1_128.Count >= iStep Then
            Create_DownsampleData_Step4(dalvirix_Data_AccX_1_128, dalvirix_Data_AccX_1_256)
        End If
        If dalvirix_Data_AccY_1_128.Count >= iStep Then
            Create_DownsampleData_Step4(dalvirix_Data_AccY_1_128, dalvirix_Data_AccY_1_256)
        End If
        If dalvirix_Data_AccZ_1_128.Count >= iStep Then
            Create_DownsampleData_Step4(dalvirix_Data_AccZ_1_128, dalvirix_Data_AccZ_1_256)
        End If

        dalvirix_Data_Time_1_512.Clear()
        dalvirix_Data_AccX_1_512.Clear()
        dalvirix_Data_AccY_1_512.Clear()
        dalvirix_Data_AccZ_1_512.Clear()
        dalvirix_Data_Time_1_512.Capacity = dalvirix_Data_Time_1_256.Count \ 2 + 2
        dalvirix_Data_AccX_1_512.Capacity = dalvirix_Data_Time_1_512.Capacity
        dalvirix_Data_AccY_1_512.Capacity = dalvirix_Data_Time_1_512.Capacity
        dalvirix_Data_AccZ_1_512.Capacity = dalvirix_Data_Time_1_512.Capacity
        For i As Integer = 0 To dalvirix_Data_Time_1_256.Count - iStep - 1 Step iStep
            dalvirix_Data_Time_1_512.Add(dalvirix_Data_Time_1_256(i))
            dalvirix_Data_Time_1_512.Add(dalvirix_Data_Time_1_256(i + iStep - 1))
        Next
        If dalvirix_Data_AccX_1_256.Count >= iStep Then
            Create_DownsampleData_Step4(dalvirix_Data_AccX_1_256, dalvirix_Data_AccX_1_512)
        End If
        If dalvirix_Data_AccY_1_256.Count >= iStep Then
            Create_DownsampleData_Step4(dalvirix_Data_AccY_1_256, dalvirix_Data_AccY_1_512)
        End If
        If dalvirix_Data_AccZ_1_256.Count >= iStep Then
            Create_DownsampleData_Step4(dalvirix_Data_AccZ_1_256, dalvirix_Data_AccZ_1_512)
        End If

        ' Once a level has fewer than five entries, the time loop and Create_DownsampleData_Step4
        ' add nothing for every higher level, so those levels stay empty.
        dalvirix_Data_Time_1_1024.Clear()
        dalvirix_Data_AccX_1_1024.Clear()
        dalvirix_Data_AccY_1_1024.Clear()
        dalvirix_Data_AccZ_1_1024.Clear()
        dalvirix_Data_Time_1_1024.Capacity = dalvirix_Data_Time_1_512.Count \ 2 + 2
        dalvirix_Data_AccX_1_1024.Capacity = dalvirix_Data_Time_1_1024.Capacity
        dalvirix_Data_AccY_1_1024.Capacity = dalvirix_Data_Time_1_1024.Capacity
        dalvirix_Data_AccZ_1_1024.Capacity = dalvirix_Data_Time_1_1024.Capacity
        For i As Integer = 0 To dalvirix_Data_Time_1_512.Count - iStep - 1 Step iStep
            dalvirix_Data_Time_1_1024.Add(dalvirix_Data_Time_1_512(i))
            dalvirix_Data_Time_1_1024.Add(dalvirix_Data_Time_1_512(i + iStep - 1))
        Next
        If dalvirix_Data_AccX_1_512.Count >= iStep Then
            Create_DownsampleData_Step4(dalvirix_Data_AccX_1_512, dalvirix_Data_AccX_1_1024)
        End If
        If dalvirix_Data_AccY_1_512.Count >= iStep Then
            Create_DownsampleData_Step4(dalvirix_Data_AccY_1_512, dalvirix_Data_AccY_1_1024)
        End If
        If dalvirix_Data_AccZ_1_512.Count >= iStep Then
            Create_DownsampleData_Step4(dalvirix_Data_AccZ_1_512, dalvirix_Data_AccZ_1_1024)
        End If

        dalvirix_Data_Time_1_2048.Clear()
        dalvirix_Data_AccX_1_2048.Clear()
        dalvirix_Data_AccY_1_2048.Clear()
        dalvirix_Data_AccZ_1_2048.Clear()
        dalvirix_Data_Time_1_2048.Capacity = dalvirix_Data_Time_1_1024.Count \ 2 + 2
        dalvirix_Data_AccX_1_2048.Capacity = dalvirix_Data_Time_1_2048.Capacity
        dalvirix_Data_AccY_1_2048.Capacity = dalvirix_Data_Time_1_2048.Capacity
        dalvirix_Data_AccZ_1_2048.Capacity = dalvirix_Data_Time_1_2048.Capacity
        For i As Integer = 0 To dalvirix_Data_Time_1_1024.Count - iStep - 1 Step iStep
            dalvirix_Data_Time_1_2048.Add(dalvirix_Data_Time_1_1024(i))
            dalvirix_Data_Time_1_2048.Add(dalvirix_Data_Time_1_1024(i + iStep - 1))
        Next
        If dalvirix_Data_AccX_1_1024.Count >= iStep Then
            Create_DownsampleData_Step4(dalvirix_Data_AccX_1_1024, dalvirix_Data_AccX_1_2048)
        End If
        If dalvirix_Data_AccY_1_1024.Count >= iStep Then
            Create_DownsampleData_Step4(dalvirix_Data_AccY_1_1024, dalvirix_Data_AccY_1_2048)
        End If
        If dalvirix_Data_AccZ_1_1024.Count >= iStep Then
            Create_DownsampleData_Step4(dalvirix_Data_AccZ_1_1024, dalvirix_Data_AccZ_1_2048)
        End If

        ' Last level, built from 1_2048. Each pair covers 4096 full samples, so N = 1,000,000
        ' leaves about 488 entries.
        dalvirix_Data_Time_1_4096.Clear()
        dalvirix_Data_AccX_1_4096.Clear()
        dalvirix_Data_AccY_1_4096.Clear()
        dalvirix_Data_AccZ_1_4096.Clear()
        dalvirix_Data_Time_1_4096.Capacity = dalvirix_Data_Time_1_2048.Count \ 2 + 2
        dalvirix_Data_AccX_1_4096.Capacity = dalvirix_Data_Time_1_4096.Capacity
        dalvirix_Data_AccY_1_4096.Capacity = dalvirix_Data_Time_1_4096.Capacity
        dalvirix_Data_AccZ_1_4096.Capacity = dalvirix_Data_Time_1_4096.Capacity
        For i As Integer = 0 To dalvirix_Data_Time_1_2048.Count - iStep - 1 Step iStep
            dalvirix_Data_Time_1_4096.Add(dalvirix_Data_Time_1_2048(i))
            dalvirix_Data_Time_1_4096.Add(dalvirix_Data_Time_1_2048(i + iStep - 1))
        Next
        If dalvirix_Data_AccX_1_2048.Count >= iStep Then
            Create_DownsampleData_Step4(dalvirix_Data_AccX_1_2048, dalvirix_Data_AccX_1_4096)
        End If
        If dalvirix_Data_AccY_1_2048.Count >= iStep Then
            Create_DownsampleData_Step4(dalvirix_Data_AccY_1_2048, dalvirix_Data_AccY_1_4096)
        End If
        If dalvirix_Data_AccZ_1_2048.Count >= iStep Then
            Create_DownsampleData_Step4(dalvirix_Data_AccZ_1_2048, dalvirix_Data_AccZ_1_4096)
        End If
    End Sub

    ''' <summary>
    ''' Appends one (min, max) pair to arrDest for each group of four consecutive source values, in
    ''' source order. arrDest is not cleared here, so the caller clears it first. Example: source 3,
    ''' -1, 7, 2 adds -1 then 7. Both lists are only read from or appended to, never reassigned.
    ''' </summary>
    Public Sub Create_DownsampleData_Step4(ByRef arrSource As List(Of Single), ByRef arrDest As List(Of Single))
        Dim fVal, fMax As Single
        Dim fMin As Single = Single.MaxValue
        fMax = Single.MinValue
        For i As Integer = 0 To arrSource.Count - 4 - 1 Step 4
            ' Reset for every group so each pair reflects only its own four values. Starting at
            ' the extreme Single values lets the group's own values replace them.
            fMin = Single.MaxValue
            fMax = Single.MinValue

            fVal = arrSource(i)
            If fVal < fMin Then
                fMin = fVal
            End If
            If fVal > fMax Then
                fMax = fVal
            End If

            fVal = arrSource(i + 1)
            If fVal < fMin Then
                fMin = fVal
            End If
            If fVal > fMax Then
                fMax = fVal
            End If

            fVal = arrSource(i + 2)
            If fVal < fMin Then
                fMin = fVal
            End If
            If fVal > fMax Then
                fMax = fVal
            End If

            fVal = arrSource(i + 3)
            If fVal < fMin Then
                fMin = fVal
            End If
            If fVal > fMax Then
                fMax = fVal
            End If

            ' Min is added before max, so in every channel level even indices hold minima and odd
            ' indices hold maxima.
            arrDest.Add(fMin)
            arrDest.Add(fMax)
        Next
    End Sub

    ''' <summary>
    ''' Bisection over a list expected in ascending order. iLow only moves to indices whose value is
    ''' below dTime, and iHigh only to indices whose value is at least dTime. The search stops when
    ''' they are equal or adjacent and returns the lower one. Example: with 0,1,2,3,4 and dTime 2.5,
    ''' iMid goes 2, 3, 2, giving 2. With dTime 2, the equal value moves iHigh instead, giving 1.
    ''' </summary>
    Public Function Get_Index_of_Time(arr As List(Of Double), dTime As Double) As Integer
        Dim iLoop, iLow, iMid As Integer
        ' -1 means not found yet; the loop runs until it is replaced.
        Dim iIndex As Integer = -1
        iLoop = 0
        If arr.Count > 0 Then
            iLow = 0
            Dim iHigh As Integer = arr.Count - 1
            iMid = (iLow + iHigh) \ 2
            While iIndex = -1
                If arr(iMid) >= dTime Then
                    iHigh = iMid
                    iMid = (iLow + iHigh) \ 2
                    ' When iLow and iHigh are equal or adjacent, (iLow + iHigh) \ 2 equals iLow,
                    ' so the result is the lower bracket index.
                    If Math.Abs(iLow - iHigh) < 2 Then
                        iIndex = iMid
                    End If
                Else
                    iLow = iMid
                    iMid = (iLow + iHigh) \ 2
                    If Math.Abs(iLow - iHigh) < 2 Then
                        iIndex = iMid
                    End If
                End If
                iLoop = iLoop + 1
                ' Caps the search at 33 passes. Each pass roughly halves the bracket, which is
                ' enough for any Integer-indexed list. Leaving here keeps iIndex at -1 for the
                ' clamps below.
                If iLoop > 32 Then
                    Exit While
                End If
            End While
        End If
        ' The clamps run in this order, so an empty list returns -1: the first clamp sets 0, then
        ' 0 is above Count - 1 = -1. Callers have to check for -1 before indexing.
        If iIndex < 0 Then
            iIndex = 0
        End If
        If iIndex > arr.Count - 1 Then
            iIndex = arr.Count - 1
        End If
        Return iIndex
    End Function

    ''' <summary>
    ''' Same search and same result rule as Get_Index_of_Time, over a Single list. Each element is
    ''' widened to Double for the comparison with dFreq.
    ''' </summary>
    Public Function Get_Index_of_Freq(arr As List(Of Single), dFreq As Double) As Integer
        Dim iLoop, iLow, iMid As Integer
        Dim iIndex As Integer = -1
        iLoop = 0
        If arr.Count > 0 Then
            iLow = 0
            Dim iHigh As Integer = arr.Count - 1
            iMid = (iLow + iHigh) \ 2
            While iIndex = -1
                If arr(iMid) >= dFreq Then
                    iHigh = iMid
                    iMid = (iLow + iHigh) \ 2
                    If Math.Abs(iLow - iHigh) < 2 Then
                        iIndex = iMid
                    End If
                Else
                    iLow = iMid
                    iMid = (iLow + iHigh) \ 2
                    If Math.Abs(iLow - iHigh) < 2 Then
                        iIndex = iMid
                    End If
                End If
                ' Same 33-pass cap as the time search.
                iLoop = iLoop + 1
                If iLoop > 32 Then
                    Exit While
                End If
            End While
        End If
        ' As in the time search, an empty list comes back as -1 after both clamps.
        If iIndex < 0 Then
            iIndex = 0
        End If
        If iIndex > arr.Count - 1 Then
            iIndex = arr.Count - 1
        End If
        Return iIndex
    End Function

    ''' <summary>
    ''' Picks the reduced level whose pair span best fits the number of full samples per unit of
    ''' VPTime's width, then passes that level's whole lists to Create_VBO_Time. iStart and iEnd
    ''' only measure the visible span; no slice of the lists is taken here.
    ''' </summary>
    Public Sub dalvirix_CreateVBO_Time()
        Dim dRatio As Double
        Dim iEnd As Integer
        Dim iStep As Integer = 1
        ' Both indices come from the full time list, so the ratio counts full samples, whatever
        ' level ends up drawn.
        Dim iStart As Integer = Get_Index_of_Time(dalvirix_Data_Time_Full, VPTime.Scale_XMin)
        iEnd = Get_Index_of_Time(dalvirix_Data_Time_Full, VPTime.Scale_XMax)
        ' Full samples per unit of VPTime.Width. Example: visible indices 1000 to 9000 over a
        ' width of 800 give 10. That selects iStep 8 and the 1_8 level, about 1000 min/max pairs
        ' for the visible range.
        dRatio = (iEnd - iStart) / VPTime.Width

        ' The ranges are half-open and doubling, so iStep becomes the largest level size not above
        ' dRatio: 1 below 4, and 4096 from 4096 upward.
        If dRatio < 4 Then
            iStep = 1
        End If
        If dRatio >= 4 AndAlso dRatio < 8 Then
            iStep = 4
        End If
        If dRatio >= 8 AndAlso dRatio < 16 Then
            iStep = 8
        End If
        If dRatio >= 16 AndAlso dRatio < 32 Then
            iStep = 16
        End If
        If dRatio >= 32 AndAlso dRatio < 64 Then
            iStep = 32
        End If
        If dRatio >= 64 AndAlso dRatio < 128 Then
            iStep = 64
        End If
        If dRatio >= 128 AndAlso dRatio < 256 Then
            iStep = 128
        End If
        If dRatio >= 256 AndAlso dRatio < 512 Then
            iStep = 256
        End If
        If dRatio >= 512 AndAlso dRatio < 1024 Then
            iStep = 512
        End If
        If dRatio >= 1024 AndAlso dRatio < 2048 Then
            iStep = 1024
        End If
        If dRatio >= 2048 AndAlso dRatio < 4096 Then
            iStep = 2048
        End If
        If dRatio >= 4096 Then
            iStep = 4096
        End If

        ' Each level is used as it stands. It matches the full data only if
        ' dalvirix_DownSample_Time ran after the full lists last changed.
        Select Case iStep
            Case 0, 1
                Create_VBO_Time(dalvirix_Data_Time_Full, dalvirix_Data_AccX_Full, dalvirix_Data_AccY_Full, dalvirix_Data_AccZ_Full)
            Case 4
                Create_VBO_Time(dalvirix_Data_Time_1_4, dalvirix_Data_AccX_1_4, dalvirix_Data_AccY_1_4, dalvirix_Data_AccZ_1_4)
            Case 8
                Create_VBO_Time(dalvirix_Data_Time_1_8, dalvirix_Data_AccX_1_8, dalvirix_Data_AccY_1_8, dalvirix_Data_AccZ_1_8)
            Case 16
                Create_VBO_Time(dalvirix_Data_Time_1_16, dalvirix_Data_AccX_1_16, dalvirix_Data_AccY_1_16, dalvirix_Data_AccZ_1_16)
            Case 32
                Create_VBO_Time(dalvirix_Data_Time_1_32, dalvirix_Data_AccX_1_32, dalvirix_Data_AccY_1_32, dalvirix_Data_AccZ_1_32)
            Case 64
                Create_VBO_Time(dalvirix_Data_Time_1_64, dalvirix_Data_AccX_1_64, dalvirix_Data_AccY_1_64, dalvirix_Data_AccZ_1_64)
            Case 128
                Create_VBO_Time(dalvirix_Data_Time_1_128, dalvirix_Data_AccX_1_128, dalvirix_Data_AccY_1_128, dalvirix_Data_AccZ_1_128)
            Case 256
                Create_VBO_Time(dalvirix_Data_Time_1_256, dalvirix_Data_AccX_1_256, dalvirix_Data_AccY_1_256, dalvirix_Data_AccZ_1_256)
            Case 512
                Create_VBO_Time(dalvirix_Data_Time_1_512, dalvirix_Data_AccX_1_512, dalvirix_Data_AccY_1_512, dalvirix_Data_AccZ_1_512)
            Case 1024
                Create_VBO_Time(dalvirix_Data_Time_1_1024, dalvirix_Data_AccX_1_1024, dalvirix_Data_AccY_1_1024, dalvirix_Data_AccZ_1_1024)
            Case 2048
                Create_VBO_Time(dalvirix_Data_Time_1_2048, dalvirix_Data_AccX_1_2048, dalvirix_Data_AccY_1_2048, dalvirix_Data_AccZ_1_2048)
            Case 4096
                Create_VBO_Time(dalvirix_Data_Time_1_4096, dalvirix_Data_AccX_1_4096, dalvirix_Data_AccY_1_4096, dalvirix_Data_AccZ_1_4096)
            Case Else
                Create_VBO_Time(dalvirix_Data_Time_Full, dalvirix_Data_AccX_Full, dalvirix_Data_AccY_Full, dalvirix_Data_AccZ_Full)
        End Select
    End Sub
#End Region

End Class
