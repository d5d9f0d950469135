''' <summary>
''' Holds one sampled draw for an occupancy type and turns depths into damage amounts. The four
''' curves map depth above the foundation to a damage fraction, and the five AsPcntOfMean fields
''' hold relative deviations from the means. Each GetSampled method scales a mean by one plus its
''' deviation. Each Calculate method subtracts the sampled foundation height from the depth, reads
''' the matching curve and multiplies by the sampled value. Callers fill the public fields first,
''' and a curve left Nothing gives zero damage.
''' </summary>
Public Class SampledOccupancyType
    'once the occupancy type is selected, a sample of the percent frequencies and dollar values are generated to populate this object.
    Public StructureFractionDD As Statistics.MonotonicCurveIncreasing = Nothing
    Public ContentFractionDD As Statistics.MonotonicCurveIncreasing = Nothing
    Public OtherFractionDD As Statistics.MonotonicCurveIncreasing = Nothing
    Public VehicleFractionDD As Statistics.MonotonicCurveIncreasing = Nothing
    ''' <summary>
    ''' Each of these is applied as a fraction of the mean, not a percent: 0.1 with a mean of 200000
    ''' gives 220000, and -1 gives 0.
    ''' </summary>
    Public FndHeightAsPcntOfMean As Double
    Public StructureValAsPcntOfMean As Double
    Public ContentValAsPcntOfMean As Double
    Public OtherValAsPcntOfMean As Double
    Public VehicleValAsPcntOfMean As Double
    Public Function GetSampledFoundationHeight(ByVal MeanFoundationHeight As Single) As Single
        Return MeanFoundationHeight + (Me.FndHeightAsPcntOfMean * MeanFoundationHeight)
    End Function
    Public Function GetSampledStructureValue(ByVal MeanStructureValue As Single) As Single
        Return MeanStructureValue + (Me.StructureValAsPcntOfMean * MeanStructureValue)
    End Function
    Public Function GetSampledContentValue(ByVal MeanContentValue As Single) As Single
        Return MeanContentValue + (Me.ContentValAsPcntOfMean * MeanContentValue)
    End Function
    Public Function GetSampledOtherValue(ByVal MeanOtherValue As Single) As Single
        Return MeanOtherValue + (Me.OtherValAsPcntOfMean * MeanOtherValue)
    End Function
    Public Function GetSampledVehicleValue(ByVal MeanVehicleValue As Single) As Single
        Return MeanVehicleValue + (Me.VehicleValAsPcntOfMean * MeanVehicleValue)
    End Function
    ''' <summary>
    ''' The sampled foundation height is taken as an argument, so one height from
    ''' GetSampledFoundationHeight can serve all four damage categories.
    ''' </summary>
    Public Function CalculateStructureDamage(ByVal Depth As Single, ByVal MeanStructureValue As Single, ByVal SampledFoundationHeight As Single) As Single
        If IsNothing(StructureFractionDD) Then
            Return 0.0
        End If
        ' This is the depth above the foundation: depth 8 with a foundation of 2.5 gives 5.5. It
        ' is negative below the foundation, where the curve decides the fraction.
        Dim depthinStructure As Double = Depth - SampledFoundationHeight
        Return Me.GetSampledStructureValue(MeanStructureValue) * Me.StructureFractionDD.GetYfromX(depthinStructure)
    End Function
    Public Function CalculateContentDamage(ByVal Depth As Single, ByVal MeanContentValue As Single, ByVal SampledFoundationHeight As Single) As Single
        If IsNothing(ContentFractionDD) Then
            Return 0.0
        End If
        Dim depthinStructure As Double = Depth - SampledFoundationHeight
        Return Me.GetSampledContentValue(MeanContentValue) * Me.ContentFractionDD.GetYfromX(depthinStructure)
    End Function
    Public Function CalculateOtherDamage(ByVal Depth As Single, ByVal MeanOtherValue As Single, ByVal SampledFoundationHeight As Single) As Single
        If IsNothing(OtherFractionDD) Then
            Return 0.0
        End If
        Dim depthinStructure As Double = Depth - SampledFoundationHeight
        Return Me.GetSampledOtherValue(MeanOtherValue) * Me.OtherFractionDD.GetYfromX(depthinStructure)
    End Function
    Public Function CalculateVehicleDamage(ByVal Depth As Single, ByVal MeanVehicleValue As Single, ByVal SampledFoundationHeight As Single) As Single
        If IsNothing(VehicleFractionDD) Then
            Return 0.0
        End If
        Dim depthinStructure As Double = Depth - SampledFoundationHeight
        Return Me.GetSampledVehicleValue(MeanVehicleValue) * Me.VehicleFractionDD.GetYfromX(depthinStructure)
    End Function
End Class
