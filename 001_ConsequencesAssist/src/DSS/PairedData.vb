' Holds paired data as parallel X and Y Double arrays; the getters return the stored arrays
' themselves, not copies.
Imports Consequences_Assist.DSS

Namespace DSS
    Public Class PairedData
        Inherits DSSObject


        Private _XS() As Double
        Private _YS() As Double


        Public Sub New(ByRef Xvalues() As Single, ByRef yvalues() As Single)
            Dim i As Int32
            ' The values are copied into new arrays and widened from Single to Double; yvalues
            ' must have at least as many entries as Xvalues.
            ReDim _XS(Xvalues.Count - 1), _YS(yvalues.Count - 1)
            For i = 0 To Xvalues.Count - 1
                _XS(i) = Xvalues(i)
                _YS(i) = yvalues(i)
            Next
        End Sub

        Public Sub New(ByRef Xvalues() As Double, ByRef yvalues() As Double)

            ' The caller's arrays are kept, not copied.
            _XS = Xvalues
            _YS = yvalues
        End Sub


        Public ReadOnly Property GetYValues() As Double()
            Get
                Return _YS
            End Get
        End Property

        Public ReadOnly Property GetXValues() As Double()
            Get
                Return _XS

            End Get
        End Property
    End Class
End Namespace
