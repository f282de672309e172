Imports System.Numerics

Namespace Core.Export.Slicing

    ''' <summary>
    ''' The numbers the user gives the slicer, from slicing up to gcode on the
    ''' bed. Scale says how many millimetres one model unit is.
    ''' </summary>
    Public NotInheritable Class SliceSettings

        ''' <summary>
        ''' 10 means one model unit becomes 10 mm. ValidationError allows 0.001 to 100000.
        ''' </summary>
        Public Property Scale As Single = 10.0F
        Public Property LayerHeight As Single = 0.2F
        Public Property LineWidth As Single = 0.45F

        ' The walls around the outside and the fill in the middle.
        Public Property Perimeters As Integer = 2
        ''' <summary>
        ''' A share, not a percentage: 0.2 is 20 percent, and ValidationError allows 0 to 1.
        ''' </summary>
        Public Property InfillDensity As Single = 0.2F
        Public Property TopLayers As Integer = 4
        Public Property BottomLayers As Integer = 4
        ''' <summary>
        ''' Like LayerHeight, this may not exceed LineWidth.
        ''' </summary>
        Public Property FirstLayerHeight As Single = 0.2F

        ' Layers can take up different heights.
        Public Property AdaptiveLayers As Boolean
        ''' <summary>
        ''' Must not exceed LayerHeight, but only while AdaptiveLayers is on.
        ''' </summary>
        Public Property MinLayerHeight As Single = 0.08F
        Public Property AdaptiveStep As Single = 0.15F

        ' The infill pattern, the wall order and where the seam goes.
        Public Property InfillPattern As InfillPattern = InfillPattern.Lines
        Public Property InfillAngle As Single = 45.0F
        Public Property OuterWallFirst As Boolean
        Public Property Seam As SeamPlacement = SeamPlacement.Nearest

        ' Bed adhesion: the skirt and the brim around the first layer.
        Public Property SkirtLoops As Integer = 1
        Public Property SkirtDistance As Single = 5.0F
        Public Property BrimWidth As Single

        ' Support under overhanging walls.
        Public Property Supports As Boolean
        Public Property SupportAngle As Single = 50.0F
        Public Property SupportSpacing As Single = 2.5F
        Public Property BridgeSpeed As Single = 25.0F
        Public Property BridgeFlow As Single = 0.95F

        ' The extruder.
        Public Property FilamentDiameter As Single = 1.75F
        Public Property Flow As Single = 1.0F
        Public Property NozzleTemperature As Integer = 210
        Public Property BedTemperature As Integer = 60
        ''' <summary>
        ''' A share from 0 to 1, like InfillDensity.
        ''' </summary>
        Public Property FanSpeed As Single = 1.0F

        ' The speeds in millimetres a second.
        Public Property PrintSpeed As Single = 50.0F
        Public Property OuterWallSpeed As Single = 30.0F
        Public Property FirstLayerSpeed As Single = 20.0F
        Public Property TravelSpeed As Single = 150.0F

        ' Retraction so nothing oozes on a move.
        Public Property Retraction As Single = 0.8F
        Public Property ZHop As Single

        ' The bed and where the model stands on it.
        Public Property BedWidth As Single = 220.0F
        Public Property BedDepth As Single = 220.0F
        Public Property OffsetX As Single
        Public Property OffsetY As Single

        ' Gcode that runs before and after the layers.
        Public Property StartGcode As String = ""
        Public Property EndGcode As String = ""

        ''' <summary>
        ''' Checks that every value is one a printer can use.
        ''' </summary>
        ''' <returns>Nothing when every setting is ok, the problem in an error message otherwise.</returns>
        Public Function ValidationError() As String

            ' Inclusive range test that also fails for NaN and both infinities, so a field left at
            ' an infinity never passes.
            Dim inRange As Func(Of Single, Single, Single, Boolean) = Function(v, least, most) Single.IsFinite(v) AndAlso v >= least AndAlso v <= most

            ' Checks run in this order and the first failure is returned, so a user fixing one
            ' value may then see the next message.
            If Not inRange(Scale, 0.001F, 100000.0F) Then Return "Scale must be between 0.001 and 100000 millimetres a unit."
            If Not inRange(LayerHeight, 0.02F, 2.0F) Then Return "Layer height must be between 0.02 and 2 mm."
            If Not inRange(LineWidth, 0.1F, 3.0F) Then Return "Line width must be between 0.1 and 3 mm."
            ' Equal values pass: a 0.45 mm layer with a 0.45 mm line is accepted, 0.46 is not.
            If LayerHeight > LineWidth Then Return "A layer cannot be higher than the line is wide."
            If Perimeters < 0 OrElse Perimeters > 20 Then Return "Use 0 to 20 walls."
            If Not inRange(InfillDensity, 0F, 1F) Then Return "Infill is a share from 0 to 1."
            If TopLayers < 0 OrElse TopLayers > 100 OrElse BottomLayers < 0 OrElse BottomLayers > 100 Then Return "Use 0 to 100 solid layers at the top and the bottom."
            ' This comes after the range checks, so each of the four values here is already known
            ' to be in range.
            If Perimeters = 0 AndAlso InfillDensity = 0 AndAlso TopLayers = 0 AndAlso BottomLayers = 0 Then Return "With no walls, infill or solid layers there is nothing to print."
            If Not inRange(FirstLayerHeight, 0.02F, 2.0F) OrElse FirstLayerHeight > LineWidth Then Return "The first layer must be between 0.02 mm and the line width high."
            ' The tie to LayerHeight applies only with AdaptiveLayers on; otherwise just the 0.02
            ' to 2 mm range is checked.
            If Not inRange(MinLayerHeight, 0.02F, 2.0F) OrElse (AdaptiveLayers AndAlso MinLayerHeight > LayerHeight) Then Return "The least adaptive layer must be between 0.02 mm and the layer height."
            If Not inRange(AdaptiveStep, 0.01F, 5.0F) Then Return "The adaptive step must be between 0.01 and 5 mm."
            ' IsDefined rejects an integer cast into either enum that matches no named member.
            If Not [Enum].IsDefined(GetType(InfillPattern), InfillPattern) OrElse Not [Enum].IsDefined(GetType(SeamPlacement), Seam) Then Return "Unknown infill pattern or seam placement."
            ' Both ends are included, so -360 and 360 pass.
            If Not inRange(InfillAngle, -360.0F, 360.0F) Then Return "The infill angle must be within 360 degrees."
            If SkirtLoops < 0 OrElse SkirtLoops > 20 OrElse Not inRange(SkirtDistance, 0.0F, 50.0F) Then Return "Use 0 to 20 skirt loops, up to 50 mm from the model."
            If Not inRange(BrimWidth, 0.0F, 50.0F) Then Return "A brim can be up to 50 mm wide."
            If Not inRange(SupportAngle, 5.0F, 85.0F) Then Return "The support angle must be between 5 and 85 degrees."
            If Not inRange(SupportSpacing, 0.5F, 20.0F) Then Return "Support lines must be between 0.5 and 20 mm apart."
            If Not inRange(BridgeSpeed, 1.0F, 1000.0F) OrElse Not inRange(BridgeFlow, 0.3F, 2.0F) Then Return "Bridges need a speed from 1 to 1000 mm/s and a flow from 0.3 to 2."
            If Not inRange(FilamentDiameter, 0.5F, 5.0F) Then Return "Filament diameter must be between 0.5 and 5 mm."
            If Not inRange(Flow, 0.5F, 2.0F) Then Return "Flow must be between 0.5 and 2."
            ' Temperatures are whole degrees, and 0 passes for both.
            If NozzleTemperature < 0 OrElse NozzleTemperature > 500 OrElse BedTemperature < 0 OrElse BedTemperature > 200 Then Return "Temperatures are out of range."
            If Not inRange(FanSpeed, 0F, 1F) Then Return "Fan speed is a share from 0 to 1."
            ' Travel may go up to 2000 mm/s, the other speeds only up to 1000.
            If Not inRange(PrintSpeed, 1.0F, 1000.0F) OrElse Not inRange(OuterWallSpeed, 1.0F, 1000.0F) OrElse Not inRange(FirstLayerSpeed, 1.0F, 1000.0F) OrElse Not inRange(TravelSpeed, 1.0F, 2000.0F) Then Return "Speeds must be between 1 and 1000 mm/s (travel 2000)."
            If Not inRange(Retraction, 0.0F, 20.0F) OrElse Not inRange(ZHop, 0.0F, 10.0F) Then Return "Retraction must be between 0 and 20 mm, and its lift up to 10 mm."
            If Not inRange(BedWidth, 10.0F, 5000.0F) OrElse Not inRange(BedDepth, 10.0F, 5000.0F) Then Return "The bed must be between 10 and 5000 mm each way."
            If Not inRange(OffsetX, -5000.0F, 5000.0F) OrElse Not inRange(OffsetY, -5000.0F, 5000.0F) Then Return "The model's place on the bed is out of range."
            ' Nothing counts as empty here, so G-code left as Nothing passes the length check.
            If (If(StartGcode, "")).Length > 20000 OrElse (If(EndGcode, "")).Length > 20000 Then Return "Start and end G-code can be up to 20000 characters each."

            ' Nothing, not an empty string, means every setting passed; callers test for Nothing.
            Return Nothing

        End Function

    End Class

    ''' <summary>
    ''' One road the print head makes, from a wall loop back to the start to a
    ''' line of travel.
    ''' </summary>
    Public NotInheritable Class ToolPath

        Public Sub New(points As Vector2(), kind As ToolPathKind, closed As Boolean, Optional tool As Integer = 0)
            ' The caller's array is kept as is, not copied, so later changes to it show up in
            ' Points and Length.
            Me.Points = points
            Me.Kind = kind
            Me.Closed = closed
            Me.Tool = tool
        End Sub

        ''' <summary>The corners of the road in order.</summary>
        Public ReadOnly Points As Vector2()

        ''' <summary>What the road is for.</summary>
        Public ReadOnly Kind As ToolPathKind

        ''' <summary>True when the last corner leads back to the first one.</summary>
        Public ReadOnly Closed As Boolean

        ''' <summary>The tool the move is made with.</summary>
        Public ReadOnly Tool As Integer

        ''' <summary>How long the road is.</summary>
        Public ReadOnly Property Length As Single
            Get
                Dim d = 0.0F
                ' With zero or one point the loop does not run and the length is 0. A path built
                ' with Nothing for points throws here.
                For i = 1 To Points.Length - 1
                    d += Vector2.Distance(Points(i - 1), Points(i))
                Next
                ' The closing edge is added only for more than one point. A 10 by 10 square given
                ' as four corners is 30 long open and 40 closed.
                If Closed AndAlso Points.Length > 1 Then d += Vector2.Distance(Points(Points.Length - 1), Points(0))
                Return d
            End Get
        End Property

    End Class

    ''' <summary>
    ''' The roads to print at one height of the model.
    ''' </summary>
    Public NotInheritable Class SliceLayer

        ''' <summary>The height the layer is printed at.</summary>
        Public Property Z As Single

        ''' <summary>How thick the layer is.</summary>
        Public Property Height As Single

        ''' <summary>The roads of the layer in the order the head makes them.</summary>
        Public ReadOnly Paths As New List(Of ToolPath)

    End Class

    ''' <summary>
    ''' Everything the slicer makes of a model: the layers in print order and
    ''' some facts about the print that goes with them.
    ''' </summary>
    Public NotInheritable Class SliceResult

        ''' <summary>The layers in print order.</summary>
        Public ReadOnly Layers As New List(Of SliceLayer)

        ''' <summary>The size of the model.</summary>
        Public Property Size As Vector3

        ''' <summary>How much road is laid down in total.</summary>
        Public Property ExtrudedLength As Double

        ''' <summary>How much filament is said to be needed, as a length.</summary>
        Public Property FilamentLength As Double

        ''' <summary>How much of each tool's filament is needed, one per tool.</summary>
        Public Property FilamentByTool As Double() = New Double(0) {}

        ''' <summary>How long the print is said to take, in seconds.</summary>
        Public Property PrintSeconds As Double

        ''' <summary>Things the slicer wants to say, for example a model that does not fit the bed.</summary>
        Public ReadOnly Warnings As New List(Of String)

    End Class

End Namespace
