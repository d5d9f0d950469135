Imports Consequences_Assist
Imports Xunit

Public Class SampledOccupancyTypeTests
    Private Function Curve() As Statistics.MonotonicCurveIncreasing
        ' fraction damaged by depth above the foundation
        Return New Statistics.MonotonicCurveIncreasing(New Single() {0, 2, 4}, New Single() {0, 0.4, 0.6})
    End Function

    <Fact>
    Public Sub DamagesAreSampledValueTimesFractionAtDepthInStructure()
        ' Each factor scales the mean by one plus itself: value 100000 becomes 90000, content 1000
        ' becomes 1200, and foundation 2 becomes 3.
        Dim occ As New SampledOccupancyType With {
            .StructureFractionDD = Curve(), .ContentFractionDD = Curve(),
            .StructureValAsPcntOfMean = -0.1, .ContentValAsPcntOfMean = 0.2, .FndHeightAsPcntOfMean = 0.5}
        Dim foundation As Single = occ.GetSampledFoundationHeight(2)
        Assert.Equal(3.0F, foundation)
        ' 4 ft of water over a 3 ft foundation is 1 ft in the structure: fraction 0.2
        Assert.Equal(90000 * 0.2, occ.CalculateStructureDamage(4, 100000, foundation), 1)
        Assert.Equal(1200 * 0.2, occ.CalculateContentDamage(4, 1000, foundation), 2)
        ' beyond the curve the last fraction holds
        Assert.Equal(90000 * 0.6, occ.CalculateStructureDamage(20, 100000, foundation), 1)
    End Sub

    <Fact>
    Public Sub NoCurveGivesNoDamage_WaterBelowFoundationGivesFirstFraction()
        ' Only the structure curve is set, so other and vehicle damage have no curve and give
        ' zero. A depth of 1 over a foundation of 3 lies 2 below the curve's first point, whose
        ' fraction is 0.
        Dim occ As New SampledOccupancyType With {.StructureFractionDD = Curve()}
        Assert.Equal(0.0F, occ.CalculateOtherDamage(5, 1000, 0))
        Assert.Equal(0.0F, occ.CalculateVehicleDamage(5, 1000, 0))
        Assert.Equal(0.0F, occ.CalculateStructureDamage(1, 1000, 3))
    End Sub
End Class
