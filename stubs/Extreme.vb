' Stand-in for Extreme Optimization's numerical library, which is not served here: the vectors and
' the real FFT that midaRo calls. The transform itself is handed on to MathNet.Numerics, without
' scaling, every bin of the complex result filled.
Imports MathNet.Numerics.IntegralTransforms

Namespace Extreme.Mathematics

    Public Structure Complex
        Public Re, Im As Double

        Public ReadOnly Property Magnitude As Double
            Get
                Return Math.Sqrt(Re * Re + Im * Im)
            End Get
        End Property
    End Structure

    Public Class Vector
        Public Shared Function Create(length As Integer) As LinearAlgebra.DenseVector
            Return New LinearAlgebra.DenseVector(length)
        End Function
    End Class

    ''' <summary>
    ''' The elements and their count, shared by both kinds of vector.
    ''' </summary>
    Public MustInherit Class ElementVector(Of T)
        Friend ReadOnly Values As T()

        Protected Sub New(length As Integer)
            ReDim Values(length - 1)
        End Sub

        Default Public Property Item(index As Integer) As T
            Get
                Return Values(index)
            End Get
            Set(value As T)
                Values(index) = value
            End Set
        End Property

        Public ReadOnly Property Length As Integer
            Get
                Return Values.Length
            End Get
        End Property
    End Class

    Public Class ComplexVector
        Inherits ElementVector(Of Complex)

        Private Sub New(length As Integer)
            MyBase.New(length)
        End Sub

        Public Shared Function Create(length As Integer) As ComplexVector
            Return New ComplexVector(length)
        End Function
    End Class

End Namespace

Namespace Extreme.Mathematics.LinearAlgebra

    Public Class DenseVector
        Inherits ElementVector(Of Double)

        Friend Sub New(length As Integer)
            MyBase.New(length)
        End Sub
    End Class

End Namespace

Namespace Extreme.Mathematics.SignalProcessing

    Public Enum RealFftFormat
        NoSymmetry
    End Enum

    Public Class Fft
        Implements IDisposable

        Private ReadOnly length As Integer

        Friend Sub New(length As Integer)
            Me.length = length
        End Sub

        Public Function ForwardTransform(input As LinearAlgebra.DenseVector) As ComplexVector
            Dim output As ComplexVector = ComplexVector.Create(length)
            ForwardTransform(input, output, RealFftFormat.NoSymmetry)
            Return output
        End Function

        ''' <summary>
        ''' The format argument is ignored here, and every bin of the full spectrum is always
        ''' filled. In Extreme Optimization, the format chooses how the complex result of a real FFT
        ''' is laid out.
        ''' </summary>
        Public Sub ForwardTransform(input As LinearAlgebra.DenseVector, output As ComplexVector, format As RealFftFormat)
            Dim samples(length - 1) As System.Numerics.Complex
            For i As Integer = 0 To length - 1
                samples(i) = New System.Numerics.Complex(input(i), 0)
            Next
            Fourier.Forward(samples, FourierOptions.NoScaling)
            For i As Integer = 0 To length - 1
                output.Values(i) = New Complex With {.Re = samples(i).Real, .Im = samples(i).Imaginary}
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace

Namespace Extreme.Mathematics.CoreImplementations

    Public Class Fft
        Public Shared Function Create1DRealFft(length As Integer) As SignalProcessing.Fft
            Return New SignalProcessing.Fft(length)
        End Function
    End Class

End Namespace
