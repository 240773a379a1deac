' Declares fixed-size two-dimensional and one-dimensional Single buffers as value types nested in
' one class. Each structure wraps a single array field, fd, whose upper bounds are recorded by a
' VBFixedArray attribute, and an Initialize method that allocates fd with those same bounds. The
' structures share no state and do not call each other, so their only ordering rule is per
' instance: fd is Nothing until Initialize runs, so any indexing before that fails. Every array is
' zero-based, so each dimension holds one more element than its stated upper bound.
Option Strict Off
Option Explicit On

''' <summary>
''' The class has no fields or methods of its own, so creating it allocates nothing; it only scopes
''' the structure names, which callers write as mnd_class1.f8784_31s and so on.
''' </summary>
Public Class mnd_class1
    ''' <summary>
    ''' Bounds (30, 8783) give 31 × 8784 = 272,304 Singles, about 1.09 MB at four bytes each,
    ''' allocated on each Initialize.
    ''' </summary>
    Public Structure f8784_31s
        ''' <summary>
        ''' The attribute only describes the array's size, for use by Visual Basic file functions
        ''' such as FilePut and FileGet; it allocates nothing. In .NET the last index varies fastest
        ''' in memory, so a loop that steps the second index walks contiguous storage.
        ''' </summary>
        <VBFixedArray(30, 8783)> Public fd(,) As Single

        ''' <summary>
        ''' Calling Initialize again replaces fd with a fresh zero-filled array and discards earlier
        ''' values. Because the array is a reference type, copying a structure value copies only the
        ''' reference, so both copies see the same data until one of them calls Initialize.
        ''' </summary>
        Public Sub Initialize()
            ' The ReDim bounds repeat the attribute's bounds, so the array actually allocated has
            ' the size the attribute declares.
            ReDim fd(30, 8783)
        End Sub
    End Structure
    ''' <summary>
    ''' 21 × 8784 = 184,464 values.
    ''' </summary>
    Public Structure f8784_21s
        <VBFixedArray(20, 8783)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(20, 8783)
        End Sub
    End Structure
    ''' <summary>
    ''' Only two rows, index 0 and 1, each 8784 long, for 17,568 values.
    ''' </summary>
    Public Structure f8784_2s
        <VBFixedArray(1, 8783)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(1, 8783)
        End Sub
    End Structure
    ''' <summary>
    ''' 11 × 527,043 = 5,797,473 Singles, about 23.2 MB per allocation. Arrays this large go on the
    ''' .NET large object heap, so repeated Initialize calls on many instances can raise memory use
    ''' quickly.
    ''' </summary>
    Public Structure f527043_11s
        <VBFixedArray(10, 527042)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(10, 527042)
        End Sub
    End Structure
    ''' <summary>
    ''' 168 × 1232 = 206,976 values.
    ''' </summary>
    Public Structure f1232_168s
        <VBFixedArray(167, 1231)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(167, 1231)
        End Sub
    End Structure
    ''' <summary>
    ''' A small 11 × 12 grid of 132 values, indexed fd(0..10, 0..11).
    ''' </summary>
    Public Structure impdata
        <VBFixedArray(10, 11)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(10, 11)
        End Sub
    End Structure
    ''' <summary>
    ''' 4 × 12 = 48 values.
    ''' </summary>
    Public Structure impdata4
        <VBFixedArray(3, 11)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(3, 11)
        End Sub
    End Structure
    Public Structure impdataH
        <VBFixedArray(3, 8783)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(3, 8783)
        End Sub
    End Structure
    ''' <summary>
    ''' Three rows, index 0 to 2, each 8784 long.
    ''' </summary>
    Public Structure get_sp_data
        <VBFixedArray(2, 8783)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(2, 8783)
        End Sub
    End Structure
    ''' <summary>
    ''' 3 × 35,136 = 105,408 values.
    ''' </summary>
    Public Structure get_sp_data15
        <VBFixedArray(2, 35135)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(2, 35135)
        End Sub
    End Structure
    ''' <summary>
    ''' One-dimensional with upper bound 2, so it holds three elements, fd(0) through fd(2).
    ''' </summary>
    Public Structure pa2
        <VBFixedArray(2)> Public fd() As Single

        Public Sub Initialize()
            ReDim fd(2)
        End Sub
    End Structure
    ''' <summary>
    ''' Upper bound 1 gives two elements, fd(0) and fd(1).
    ''' </summary>
    Public Structure pa1
        <VBFixedArray(1)> Public fd() As Single

        Public Sub Initialize()
            ReDim fd(1)
        End Sub
    End Structure
    ''' <summary>
    ''' 16 × 367 = 5,872 values.
    ''' </summary>
    Public Structure f367_16s
        <VBFixedArray(15, 366)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(15, 366)
        End Sub
    End Structure
    Public Structure f15_16s
        <VBFixedArray(15, 14)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(15, 14)
        End Sub
    End Structure
    Public Structure f39_16s
        <VBFixedArray(15, 38)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(15, 38)
        End Sub
    End Structure
    ''' <summary>
    ''' 17 × 8762 = 148,954 values.
    ''' </summary>
    Public Structure f8762_17s
        <VBFixedArray(16, 8761)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(16, 8761)
        End Sub
    End Structure
    Public Structure f26282_17s
        <VBFixedArray(16, 28281)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(16, 28281)
        End Sub
    End Structure
    Public Structure pa3
        <VBFixedArray(3)> Public fd() As Single

        Public Sub Initialize()
            ReDim fd(3)
        End Sub
    End Structure
    Public Structure pa5
        <VBFixedArray(5)> Public fd() As Single

        Public Sub Initialize()
            ReDim fd(5)
        End Sub
    End Structure
    Public Structure f8764_4s
        <VBFixedArray(3, 8783)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(3, 8783)
        End Sub
    End Structure
    ''' <summary>
    ''' Here the first dimension is the long one: 81 × 13 = 1,053 values, indexed fd(0..80, 0..12).
    ''' </summary>
    Public Structure f13_81s
        <VBFixedArray(80, 12)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(80, 12)
        End Sub
    End Structure
    ''' <summary>
    ''' 64 × 8784 = 562,176 values, about 2.25 MB.
    ''' </summary>
    Public Structure f8784_64s
        <VBFixedArray(63, 8783)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(63, 8783)
        End Sub
    End Structure
    Public Structure f42s
        <VBFixedArray(44)> Public fd() As Single

        Public Sub Initialize()
            ReDim fd(44)
        End Sub
    End Structure
    ''' <summary>
    ''' 17 × 525,602 = 8,935,234 Singles, about 35.7 MB, the largest buffer declared here.
    ''' </summary>
    Public Structure f525602_17s
        <VBFixedArray(16, 525601)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(16, 525601)
        End Sub
    End Structure
    Public Structure f8762_6s
        <VBFixedArray(5, 8761)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(5, 8761)
        End Sub
    End Structure
    Public Structure f8761_6s
        <VBFixedArray(5, 8760)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(5, 8760)
        End Sub
    End Structure
    ''' <summary>
    ''' 4 × 87,840 = 351,360 values.
    ''' </summary>
    Public Structure f87840_4s
        <VBFixedArray(3, 87839)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(3, 87839)
        End Sub
    End Structure
    Public Structure f8784_3s
        <VBFixedArray(3, 8783)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(3, 8783)
        End Sub
    End Structure
    Public Structure f14_2s
        <VBFixedArray(1, 13)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(1, 13)
        End Sub
    End Structure
    Public Structure f8761_2s
        <VBFixedArray(1, 8760)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(1, 8760)
        End Sub
    End Structure
    Public Structure f8761_4s
        <VBFixedArray(3, 8760)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(3, 8760)
        End Sub
    End Structure
    Public Structure f8761_9s
        <VBFixedArray(8, 8760)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(8, 8760)
        End Sub
    End Structure
    Public Structure f8761_11s
        <VBFixedArray(10, 8760)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(10, 8760)
        End Sub
    End Structure
    Public Structure f8761_12s
        <VBFixedArray(11, 8760)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(11, 8760)
        End Sub
    End Structure
    Public Structure f8761_15s
        <VBFixedArray(14, 8760)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(14, 8760)
        End Sub
    End Structure
    Public Structure f8760_11s
        <VBFixedArray(10, 8759)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(10, 8759)
        End Sub
    End Structure
    Public Structure f8760_14s
        <VBFixedArray(13, 8759)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(13, 8759)
        End Sub
    End Structure
    ''' <summary>
    ''' 158 × 8761 = 1,384,238 values, about 5.5 MB.
    ''' </summary>
    Public Structure f8761_158s
        <VBFixedArray(157, 8760)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(157, 8760)
        End Sub
    End Structure
    ''' <summary>
    ''' 4 × 525,605 = 2,102,420 values.
    ''' </summary>
    Public Structure f525605_4s
        <VBFixedArray(3, 525604)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(3, 525604)
        End Sub
    End Structure
    Public Structure f525603_8s
        <VBFixedArray(7, 525602)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(7, 525602)
        End Sub
    End Structure
    Public Structure f527042_7s
        <VBFixedArray(6, 527041)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(6, 527041)
        End Sub
    End Structure
    ''' <summary>
    ''' 12 × 52,560 = 630,720 values.
    ''' </summary>
    Public Structure f52560_12s
        <VBFixedArray(11, 52559)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(11, 52559)
        End Sub
    End Structure
    ''' <summary>
    ''' 15 × 525,600 = 7,884,000 Singles, about 31.5 MB.
    ''' </summary>
    Public Structure f525600_15s
        <VBFixedArray(14, 525599)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(14, 525599)
        End Sub
    End Structure
    ''' <summary>
    ''' Two rows, index 0 and 1, each 525,601 long.
    ''' </summary>
    Public Structure f525601_2s
        <VBFixedArray(1, 525600)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(1, 525600)
        End Sub
    End Structure
    Public Structure f527041_9s
        <VBFixedArray(8, 527040)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(8, 527040)
        End Sub
    End Structure
    ''' <summary>
    ''' Fourteen elements, fd(0) through fd(13).
    ''' </summary>
    Public Structure f14s
        <VBFixedArray(13)> Public fd() As Single

        Public Sub Initialize()
            ReDim fd(13)
        End Sub
    End Structure
    Public Structure f8763_4s
        <VBFixedArray(3, 8762)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(3, 8762)
        End Sub
    End Structure
    Public Structure f8763_6s
        <VBFixedArray(5, 8762)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(5, 8762)
        End Sub
    End Structure
    Public Structure f8765_4s
        <VBFixedArray(3, 8764)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(3, 8764)
        End Sub
    End Structure
    Public Structure f8760_6s
        <VBFixedArray(5, 8759)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(5, 8759)
        End Sub
    End Structure
    ''' <summary>
    ''' 5 × 14 = 70 values.
    ''' </summary>
    Public Structure f14_5s
        <VBFixedArray(4, 13)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(4, 13)
        End Sub
    End Structure
    Public Structure f14_7s
        <VBFixedArray(6, 13)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(6, 13)
        End Sub
    End Structure
    Public Structure f14_8s
        <VBFixedArray(7, 13)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(7, 13)
        End Sub
    End Structure
    ''' <summary>
    ''' 35 × 14 = 490 values, with the long index first.
    ''' </summary>
    Public Structure f14_35s
        <VBFixedArray(34, 13)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(34, 13)
        End Sub
    End Structure
    ''' <summary>
    ''' 5 × 366 = 1,830 values.
    ''' </summary>
    Public Structure f366_5s
        <VBFixedArray(4, 365)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(4, 365)
        End Sub
    End Structure
    Public Structure f8761_5s
        <VBFixedArray(4, 8760)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(4, 8760)
        End Sub
    End Structure
    ''' <summary>
    ''' 22 × 8761 = 192,742 values.
    ''' </summary>
    Public Structure f8761_22s
        <VBFixedArray(21, 8760)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(21, 8760)
        End Sub
    End Structure
    Public Structure f8761_7s
        <VBFixedArray(6, 8760)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(6, 8760)
        End Sub
    End Structure
    Public Structure f8761_8s
        <VBFixedArray(7, 8760)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(7, 8760)
        End Sub
    End Structure
    Public Structure f2400_12s
        <VBFixedArray(12, 2400)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(12, 2400)
        End Sub
    End Structure
    ''' <summary>
    ''' A 4 × 6 grid of 24 values, fd(0..3, 0..5).
    ''' </summary>
    Public Structure f4_6s
        <VBFixedArray(3, 5)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(3, 5)
        End Sub
    End Structure
    ''' <summary>
    ''' Sixty-one elements, fd(0) through fd(60).
    ''' </summary>
    Public Structure f61s
        <VBFixedArray(60)> Public fd() As Single

        Public Sub Initialize()
            ReDim fd(60)
        End Sub
    End Structure
    ''' <summary>
    ''' Bounds (25, 1) put the 26-long dimension first and the 2-long one second, the reverse of
    ''' most structures here, so element j of column c is fd(j, c) with j from 0 to 25 and c 0 or 1.
    ''' </summary>
    Public Structure f2_26s
        <VBFixedArray(25, 1)> Public fd(,) As Single

        Public Sub Initialize()
            ReDim fd(25, 1)
        End Sub
    End Structure
End Class
