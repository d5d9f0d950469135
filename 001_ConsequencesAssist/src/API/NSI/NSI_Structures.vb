' Turns a list of structure features into a point shapefile. GetStructureLocations makes one point
' per feature, and a private table builder makes one attribute row per feature. Both walk features
' in the same order, so point i lines up with row i. Each public Create method reprojects the
' points from EPSG 4326 only when the output projection differs. It then computes the extent and
' passes the points and one of the two tables to the shapefile writer.
Namespace API.NSI
    Public Class NSI_Structure
        Public Feature As String
        Public properties As NSI_Properties
    End Class
    Public Class NSI_Structures
        ''' <summary>
        ''' Source projection for every point. Input x and y are taken to be EPSG 4326 coordinates,
        ''' and these points are reprojected only when the requested output differs.
        ''' </summary>
        Private _NSIProjection As GDALAssist.Projection = New GDALAssist.EPSGProjection(4326)
        Public success As String
        Public features As List(Of NSI_Structure)
        ''' <summary>
        ''' Returns points in features order. Both table builders rely on this order, so each
        ''' attribute row matches its point by index.
        ''' </summary>
        Public Function GetStructureLocations() As LifeSimGIS.PointD()
            Dim result As New List(Of LifeSimGIS.PointD)
            For i As Integer = 0 To features.Count - 1
                result.Add(New LifeSimGIS.PointD(features(i).properties.x, features(i).properties.y))
            Next
            Return result.ToArray
        End Function
        ''' <summary>
        ''' Builds the full attribute table. Rows.Add fills columns by position, so the argument
        ''' order on the row line must match the order in which columns are added. The Double values
        ''' are stored in Integer columns and are converted as each row is added.
        ''' </summary>
        Private Function GetStructureData() As DataTable
            Dim result As New DataTable
            Dim FD_NAME As New DataColumn("FD_NAME", GetType(String))
            Dim ST_DMGFUN As New DataColumn("ST_DMGFUN", GetType(String))
            Dim ST_DAMCAT As New DataColumn("ST_DAMCAT", GetType(String))
            Dim CONSTR_TYPE As New DataColumn("CONSTR_TYPE", GetType(String))
            Dim VAL_STRUCT As New DataColumn("VAL_STRUCT", GetType(Integer))
            Dim VAL_CONT As New DataColumn("VAL_CONT", GetType(Integer))
            Dim VAL_CAR As New DataColumn("VAL_CAR", GetType(Integer))
            Dim POP_2AM_U65 As New DataColumn("POP_2AM_U65", GetType(Integer))
            Dim POP_2PM_U65 As New DataColumn("POP_2PM_U65", GetType(Integer))
            Dim POP_5PM_U65 As New DataColumn("POP_5PM_U65", GetType(Integer))
            Dim POP_2AM_O65 As New DataColumn("POP_2AM_O65", GetType(Integer))
            Dim POP_2PM_O65 As New DataColumn("POP_2PM_O65", GetType(Integer))
            Dim POP_5PM_O65 As New DataColumn("POP_5PM_O65", GetType(Integer))
            Dim NUM_STORY As New DataColumn("NUM_STORY", GetType(Integer))
            Dim NUM_CARS As New DataColumn("NUM_CARS", GetType(Double))
            result.Columns.Add(FD_NAME)
            result.Columns.Add(ST_DMGFUN)
            result.Columns.Add(ST_DAMCAT)
            result.Columns.Add(CONSTR_TYPE)
            result.Columns.Add(VAL_STRUCT)
            result.Columns.Add(VAL_CONT)
            result.Columns.Add(VAL_CAR)
            result.Columns.Add(POP_2AM_U65)
            result.Columns.Add(POP_2PM_U65)
            result.Columns.Add(POP_5PM_U65)
            result.Columns.Add(POP_2AM_O65)
            result.Columns.Add(POP_2PM_O65)
            result.Columns.Add(POP_5PM_O65)
            result.Columns.Add(NUM_STORY)
            result.Columns.Add(NUM_CARS)
            ' One row per feature, in the same order as the points from GetStructureLocations.
            For Each feature As NSI_Structure In features
                result.Rows.Add(feature.properties.fd_name, feature.properties.st_dmgfun, feature.properties.st_damcat, feature.properties.constr_type, feature.properties.val_struct, feature.properties.val_cont, feature.properties.val_car, feature.properties.pop_2am_u65, feature.properties.pop_2pm_u65, feature.properties.pop_5pm_u65, feature.properties.pop_2am_o65, feature.properties.pop_2pm_o65, feature.properties.pop_5pm_o65, feature.properties.num_stories, feature.properties.num_cars)
            Next
            Return result
        End Function
        ''' <summary>
        ''' Builds the FDA-style table. Columns are added in a different order from their
        ''' declarations: Yr_Built goes in fourteenth, after Begin_Dmg. The positional values on the
        ''' row line follow that added order.
        ''' </summary>
        Private Function GetFDAStructureData() As DataTable
            Dim result As New DataTable
            Dim StructName As New DataColumn("St_NAME", GetType(String))
            Dim OccType As New DataColumn("OccType", GetType(String))
            Dim DamCat As New DataColumn("DamCat", GetType(String))
            Dim FoundHt As New DataColumn("Found_Ht", GetType(Double))
            Dim GrndElv As New DataColumn("Ground_Ht", GetType(Double))
            Dim FFE As New DataColumn("FFE", GetType(Double))
            Dim YrBuilt As New DataColumn("Yr_Built", GetType(Integer))
            Dim UseFFE As New DataColumn("UseFFE", GetType(Boolean))
            Dim UseDepths As New DataColumn("UseDBF_GE", GetType(Boolean))
            Dim VS As New DataColumn("Val_Struct", GetType(Double))
            Dim VC As New DataColumn("Val_Cont", GetType(Double))
            Dim VO As New DataColumn("Val_Other", GetType(Double))
            Dim NumS As New DataColumn("Num_Struct", GetType(Integer))
            Dim BgD As New DataColumn("Begin_Dmg", GetType(Double))
            Dim ModName As New DataColumn("Mod_Name", GetType(String))
            result.Columns.Add(StructName)
            result.Columns.Add(OccType)
            result.Columns.Add(DamCat)
            result.Columns.Add(FoundHt)
            result.Columns.Add(GrndElv)
            result.Columns.Add(FFE)
            result.Columns.Add(UseFFE)
            result.Columns.Add(UseDepths)
            result.Columns.Add(VS)
            result.Columns.Add(VC)
            result.Columns.Add(VO)
            result.Columns.Add(NumS)
            result.Columns.Add(BgD)
            result.Columns.Add(YrBuilt)
            result.Columns.Add(ModName)
            For Each feature As NSI_Structure In features
                ' Traced by position: the damage function fills OccType, and the three zeros fill
                ' Found_Ht, Ground_Ht and FFE. Both flags are False and val_car fills Val_Other.
                ' Num_Struct is 1 and Begin_Dmg is 0. Then med_yr_blt fills Yr_Built, and "Base"
                ' fills Mod_Name.
                result.Rows.Add(feature.properties.fd_name, feature.properties.st_dmgfun, feature.properties.st_damcat, 0, 0, 0, False, False, feature.properties.val_struct, feature.properties.val_cont, feature.properties.val_car, 1, 0, feature.properties.med_yr_blt, "Base")
            Next
            Return result
        End Function
        ''' <summary>
        ''' Returns True whenever it reaches the end. Any exception from the writer or from
        ''' reprojection passes to the caller rather than becoming False.
        ''' </summary>
        Public Function CreateStructureInventoryShapefile(ByVal Outputfile As String, ByVal outputprojection As GDALAssist.Projection) As Boolean
            Dim myWriter As New LifeSimGIS.ShapefileWriter(Outputfile)
            Dim pts As New LifeSimGIS.PointFeatures(Me.GetStructureLocations)
            ' Skips reprojection when the output is already EPSG 4326, so the points are written
            ' as given.
            If outputprojection.IsEqual(_NSIProjection) = False Then
                pts.Reproject(_NSIProjection, outputprojection)
            End If
            ' Computed after reprojection, so the extent is in the output projection's units.
            pts.CalculateExtent()
            myWriter.WriteFeatures(pts, Me.GetStructureData, outputprojection)
            Return True
        End Function
        ''' <summary>
        ''' Same steps as CreateStructureInventoryShapefile, but it writes the FDA-style attribute
        ''' table instead of the full one.
        ''' </summary>
        Public Function CreateFDAStructureInventoryShapefile(ByVal Outputfile As String, ByVal outputprojection As GDALAssist.Projection) As Boolean
            Dim myWriter As New LifeSimGIS.ShapefileWriter(Outputfile)
            Dim pts As New LifeSimGIS.PointFeatures(Me.GetStructureLocations)
            If outputprojection.IsEqual(_NSIProjection) = False Then
                pts.Reproject(_NSIProjection, outputprojection)
            End If
            pts.CalculateExtent()
            myWriter.WriteFeatures(pts, Me.GetFDAStructureData, outputprojection)
            Return True
        End Function
    End Class
End Namespace
