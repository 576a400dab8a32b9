' Turns stored scene settings into a standalone WPF XAML document with a gradient background, one
' or two 3D viewports, an optional clickable logo, and sliders or floating buttons that move the
' camera. Callers fill the public structure properties, which copy into private fields, and then
' call WriteXAMLFile, which writes the resources first and the layout after them. Resource keys
' written per index (colour keys per body, Geom keys per mesh) are referenced by the same index
' from the materials and viewports, so the geometry and display arrays must line up. The camera
' transforms bind by element name to sliders that are written later in the same grid.
Option Compare Text
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports System.Reflection
Imports System.IO
Imports System.Windows

Public Class XAMLCustomWriter
    ''' <summary>
    ''' Root element name, written in the opening tag, in the resources element name and in the
    ''' closing tag; with the default "Page" Header writes a plain tag, while "Window" makes it add
    ''' an x:Class attribute.
    ''' </summary>
    Private _type As String="Page"
    ''' <summary>
    ''' Selects how the camera controls appear: only Buttons makes the floating button panel
    ''' visible, Sliders and None both leave it hidden, and ControlDefStr writes the four sliders in
    ''' every case.
    ''' </summary>
    Public Enum Modifiers
        Sliders
        Buttons
        None
    End Enum
#Region "Structure Definition"

    ''' <summary>
    ''' Initial camera: CameraLocation and CameraDirection become the camera's Position and
    ''' LookDirection, YAxis and XAxis (negated) are the axes of the two slider-driven rotations,
    ''' and MinT and MaxT are half of each pan slider's range.
    ''' </summary>
    Public Structure CameraSetting
        Dim CameraLocation As Point3D
        Dim CameraDirection As Vector3D
        Dim YAxis As Vector3D
        Dim XAxis As Vector3D
        Dim MaxT As Point
        Dim MinT As Point
    End Structure

    ''' <summary>
    ''' Type decides whether ControlDefStr writes the floating button panel as visible or hidden.
    ''' </summary>
    Public Structure Control
        Dim Type As Modifiers
        Dim Margin As Thickness
    End Structure

    ''' <summary>
    ''' Vertices of one mesh, written as a flat triangle list: each run of three consecutive points
    ''' forms one triangle, so a mesh needs a multiple of three points and shared corners must be
    ''' repeated.
    ''' </summary>
    Public Structure Geom
        Dim VertexLocation() As Point3D
    End Structure

    Structure DirectionalLight
        Dim Color As Color
        Dim Direction As Vector3D
    End Structure

    ''' <summary>
    ''' Light set for one viewport; colours are written as #RRGGBB, so their alpha is dropped, and
    ''' both arrays must be assigned because their Length is read whenever a viewport is written.
    ''' </summary>
    Structure Lights
        Dim AmbientLights() As Color
        Dim DirectionalLights() As DirectionalLight
    End Structure
    Public Structure Graphical
        dim Title as string
        Dim Height As Integer
        Dim Width As Integer
        Dim UseStereo As Boolean
        ''' <summary>
        ''' Opacity of the main viewport; when UseStereo is set the second viewport gets 1 minus
        ''' this value, so 0.7 here gives 0.3 there.
        ''' </summary>
        Dim PrimaryOpacity As Double
        Dim ShowTriad as Boolean
    End Structure

    Public Structure Colors
        Dim BackgroundTop As Color
        Dim BackgroundBottom As Color
    End Structure

    ''' <summary>
    ''' Geometry(i) and Display(i) describe the same body: mesh i takes its materials and colour
    ''' keys from Display(i), so Display needs at least as many entries as Geometry. StereoLights
    ''' light only the second viewport.
    ''' </summary>
    Public Structure Content3D
        Dim Geometry() As Geom
        Dim Display() As modMeshClasses.BodyDisplay
        Dim Lights As Lights
        Dim StereoLights As Lights
    End Structure
    ''' <summary>
    ''' Image source for the logo, the string written as the click binding's CommandTarget, and a
    ''' margin of which only Right and Top reach the output.
    ''' </summary>
    Public Structure Logo
        Dim HyperLink As String
        Dim Source As String
        Dim Margin As Thickness
    End Structure
#End Region
#Region "Public Properties"

    ''' <summary>
    ''' Each public property packs or unpacks a structure to and from the private fields; the getter
    ''' builds a fresh structure every time, so changing a returned value has no effect until it is
    ''' assigned back through the setter.
    ''' </summary>
    Public Property CustomLogo() As Logo
        Get
            Dim tmp As Logo
            tmp.HyperLink = _LogoLink
            tmp.Margin = _LogoMargin
            tmp.Source = _LogoImage
            Return tmp
        End Get
        Set(value As Logo)
            _LogoLink = value.HyperLink
            _LogoMargin = value.Margin
            _LogoImage = value.Source
        End Set
    End Property

    ''' <summary>
    ''' Title, Height and Width go into the root tag; UseStereo adds the second viewport, and
    ''' ShowTriad is stored with the rest.
    ''' </summary>
    Public Property Visual() As Graphical
        Get
            Dim tmp As Graphical
            tmp.Height = _height
            tmp.Width = _width
            tmp.Title = _Title
            tmp.PrimaryOpacity = _ROpacity
            tmp.ShowTriad = _ShowTriad
            tmp.UseStereo = _StereoEnabled
            Return tmp
        End Get
        Set(value As Graphical)
            _height = value.Height
            _width = value.Width
            _Title = value.Title
            _ROpacity = value.PrimaryOpacity
            _ShowTriad = value.ShowTriad
            _StereoEnabled = value.UseStereo
        End Set

    End Property

    Public Property Background() As Colors
        Get
            Dim tmp As Colors
            tmp.BackgroundBottom = _BottomColor
            tmp.BackgroundTop = _TopColor
            Return tmp
        End Get
        Set(value As Colors)
            _BottomColor = value.BackgroundBottom
            _TopColor = value.BackgroundTop
        End Set
    End Property

    ''' <summary>
    ''' Arrays are reference types, so getter and setter hand over the same array objects; changing
    ''' elements after assigning Content changes what WriteXAMLFile writes later.
    ''' </summary>
    Public Property Content() As Content3D
        Get
            Dim tmp As Content3D
            tmp.Geometry = _Geom
            tmp.Display = _DGeom
            tmp.Lights = _Lights
            tmp.StereoLights = _SLights
            Return tmp
        End Get
        Set(value As Content3D)
            _Geom = value.Geometry
            _DGeom = value.Display
            _Lights = value.Lights
            _SLights = value.StereoLights
        End Set
    End Property

    Public Property Controls() As Control
        Get
            Dim tmp As Control
            tmp.Margin = _ControlsMargin
            tmp.Type = _Controls
            Return tmp
        End Get
        Set(value As Control)
            _ControlsMargin = value.Margin
            _Controls = value.Type
        End Set
    End Property

    Public Property InitCameraLocation() As CameraSetting
        Get
            Dim tmp As CameraSetting
            tmp.CameraDirection = _CameraDir
            tmp.CameraLocation = _CameraLoc
            tmp.YAxis = _YAxis
            tmp.XAxis = _XAxis
            tmp.MaxT = _MaxT
            tmp.MinT = _MinT
            Return tmp
        End Get
        Set(value As CameraSetting)
            _CameraDir = value.CameraDirection
            _CameraLoc = value.CameraLocation
            _YAxis = value.YAxis
            _XAxis = value.XAxis
            _MaxT = value.MaxT
            _MinT = value.MinT
        End Set
    End Property
#End Region
#Region "Read Module Variables into Strings"

    ''' <summary>
    ''' Backing fields for the public properties; the writer methods read these fields directly
    ''' rather than going through the properties.
    ''' </summary>
    Private _LogoLink As String
    Private _LogoImage As String
    Private _LogoMargin As Thickness
    Private _Title As String
    Private _width As Integer
    Private _height As Integer
    Private _StereoEnabled As Boolean
    Private _ROpacity As Double
    Private _ShowTriad as Boolean

    Private _Controls As Modifiers
    Private _ControlsMargin As Thickness

    Private _TopColor As Color
    Private _BottomColor As Color

    Private _CameraLoc As Point3D
    Private _CameraDir As Vector3D
    ''' <summary>
    ''' Parallel arrays indexed together by MeshGeomStr, MaterialsStr, MatColorsStr and ViewPortStr;
    ''' both must be assigned through Content before writing, because their Length is read
    ''' unconditionally.
    ''' </summary>
    Private _Geom() As Geom
    Private _DGeom() As modMeshClasses.BodyDisplay

    ''' <summary>
    ''' _Lights light the main viewport; _SLights light the stereo viewport and the L1 resource in
    ''' LightsStr.
    ''' </summary>
    Private _Lights As Lights
    Private _SLights As Lights

    Private _YAxis As Vector3D
    Private _XAxis  As Vector3D
    Private  _MaxT  As Point
    Private  _MinT As Point
#End Region

    ''' <summary>
    ''' Writes the whole document in one pass. The order matters because a XAML StaticResource only
    ''' finds resources declared earlier in the file, so material colours come before the meshes
    ''' that use them and both come before the viewports. An existing file at FileName is
    ''' overwritten.
    ''' </summary>
    Public Sub WriteXAMLFile(ByVal FileName As String)
        Dim StrW As New StreamWriter(FileName)

        StrW.WriteLine("<!-- Automatically generated XAML file using InStep V2.0 from https://www.valvatix.com -->")
        StrW.WriteLine(Header(_Title, _height, _width))
        ' The resources element is named after the root, e.g. Page.Resources when _type is "Page",
        ' so it always matches the opening tag.
        StrW.WriteLine("    <"+_type+".Resources>")
        ' Background colours become the resources TCol and BCol, which feed a vertical gradient
        ' running from the top colour at offset 0 to the bottom colour at offset 1.
        StrW.WriteLine("        <Color x:Key=""TCol"" A=""" & _TopColor.A & """ R=""" & _TopColor.R & """ G=""" & _TopColor.G & """ B=""" & _TopColor.B & """/>")
        StrW.WriteLine("        <Color x:Key=""BCol"" A=""" & _BottomColor.A & """ R=""" & _BottomColor.R & """ G=""" & _BottomColor.G & """ B=""" & _BottomColor.B & """/>")
        StrW.WriteLine("        <LinearGradientBrush x:Key=""bgGrad"" StartPoint=""0,0"" EndPoint=""0,1"">")
        StrW.WriteLine("            <GradientStop Color=""{StaticResource TCol}"" Offset=""0""/>")
        StrW.WriteLine("            <GradientStop Color=""{StaticResource BCol}"" Offset=""1""/>")
        StrW.WriteLine("        </LinearGradientBrush>")
        ' Material colour keys have to precede MeshGeomStr, whose materials refer to them by
        ' StaticResource.
        StrW.WriteLine(MatColorsStr())
        StrW.WriteLine(MeshGeomStr())
        StrW.WriteLine("    </" + _type + ".Resources>")
        ' Outer grid with a 60-pixel bottom row and a 60-pixel left column; the background
        ' rectangle spans all four cells, so the gradient fills the whole area.
        StrW.WriteLine("    <Grid>")
        StrW.WriteLine("        <Grid.RowDefinitions>")
        StrW.WriteLine("            <RowDefinition />")
        StrW.WriteLine("            <RowDefinition Height=""60""/>")
        StrW.WriteLine("        </Grid.RowDefinitions>")
        StrW.WriteLine("        <Grid.ColumnDefinitions>")
        StrW.WriteLine("            <ColumnDefinition Width=""60"" />")
        StrW.WriteLine("            <ColumnDefinition />")
        StrW.WriteLine("        </Grid.ColumnDefinitions>")
        StrW.WriteLine("        <Rectangle Grid.Row=""0"" Grid.Column=""0"" Grid.RowSpan=""2"" Grid.ColumnSpan=""2"" Fill=""{StaticResource bgGrad}"" />")

        ' GridDefStr opens two grids and leaves them open; the logo and viewports written next
        ' land in the inner grid's centre column, and ControlDefStr writes both closing tags, so
        ' these calls must keep this order.
        StrW.WriteLine(GridDefStr(100, 100))

        ' The logo is written only when a non-empty image source is set; with no image, nothing is
        ' written for it.
        If Not _LogoImage Is Nothing AndAlso _LogoImage <> "" Then
            StrW.WriteLine(HyperlinkLogoStr(_LogoLink, _LogoImage, 1, 1))
        End If

        ' The main viewport is always perspective, with a 45-degree field of view and the normal
        ' light set.
        StrW.WriteLine(ViewPortStr(True, _ROpacity, False, 45))

        If _StereoEnabled Then
            ' The stereo viewport overlays the same meshes with the alternate lights at the
            ' complementary opacity, e.g. a primary of 0.7 gives 0.3 here; its element names
            ' differ (vp2, VisMod2), so the two do not clash.
            StrW.WriteLine(ViewPortStr(True, 1-_ROpacity, True, 45))
        End If

        ' Comes after the viewports because it closes the grids opened by GridDefStr, and it
        ' defines the sliders that the camera bindings name.
        StrW.WriteLine(ControlDefStr)

        StrW.WriteLine("  </Grid>")
        StrW.WriteLine("</"+_type+">")

        StrW.Close()
    End Sub

    ''' <summary>
    ''' Builds the root opening tag with the WPF presentation and XAML namespaces plus Title, Height
    ''' and Width attributes, ending with &gt; so the resources element can follow directly.
    ''' </summary>
    Private Function Header(Title As String, Height As Integer, Width As Integer) As String
        Dim Ans As String = ""
        ' ToUpper makes the test independent of case, so "Window" and "window" both add the
        ' x:Class attribute.
        if _type.ToUpper="WINDOW" then
             Ans += "<" + _type + " x:Class=""xClass""" + ControlChars.NewLine
        else
            Ans += "<" + _type + ControlChars.NewLine
        End If

        Ans += "    xmlns=""http://schemas.microsoft.com/winfx/2006/xaml/presentation""" & ControlChars.NewLine
        Ans += "    xmlns:x=""http://schemas.microsoft.com/winfx/2006/xaml""" & ControlChars.NewLine
        Ans += "    Title=""" & Title & """ Height=""" & Height & """ Width=""" & Width & """>" & ControlChars.NewLine
  
        Return Ans
    End Function

    ''' <summary>
    ''' Opens a layout grid spanning the whole outer grid, with auto-sized top and bottom rows
    ''' around a star-sized middle row, and inside that middle row a nested grid with auto-sized
    ''' left and right columns around a star-sized centre column. Neither grid is closed here;
    ''' ControlDefStr closes both.
    ''' </summary>
    Private Function GridDefStr(Height As Integer, Width As Integer) As String
        Return ("        <Grid Grid.Row=""0"" Grid.Column=""0"" Grid.RowSpan=""2"" Grid.ColumnSpan=""2"">" & ControlChars.NewLine &
                "            <Grid.RowDefinitions>" & ControlChars.NewLine &
                "                <RowDefinition Height=""Auto"" Name=""RT""/>" & ControlChars.NewLine &
                "                <RowDefinition Height=""8*"" Name=""RC""/>" & ControlChars.NewLine &
                "                <RowDefinition Height=""Auto"" Name=""RB""/>" & ControlChars.NewLine &
                "            </Grid.RowDefinitions>" & ControlChars.NewLine &
                "            " & ControlChars.NewLine &
                "            <Grid Grid.Row=""1"">" & ControlChars.NewLine &
                "                <Grid.ColumnDefinitions>" & ControlChars.NewLine &
                "                    <ColumnDefinition Width=""Auto"" Name=""CL""/>" & ControlChars.NewLine &
                "                    <ColumnDefinition Width=""8*"" Name=""CC""/>" & ControlChars.NewLine &
                "                    <ColumnDefinition Width=""Auto"" Name=""CR""/>" & ControlChars.NewLine &
                "                </Grid.ColumnDefinitions>" & ControlChars.NewLine)
    End Function

    ''' <summary>
    ''' Builds the floating button panel, an empty logo image and the four camera sliders, then
    ''' closes the inner and outer grids left open by GridDefStr. The names hrs, vrs, hts and vts
    ''' are what the camera transforms in ViewPortStr bind to, so renaming a slider breaks its
    ''' binding.
    ''' </summary>
    Private Function ControlDefStr() As String
        Dim Ans As String = ""

        Ans += "                               " & ControlChars.NewLine
        Ans += "                <!-- floating buttons--> " & ControlChars.NewLine
        ' Only Modifiers.Buttons makes the panel visible; otherwise it is written hidden, so it is
        ' still present in the tree but not shown.
        If _Controls = Modifiers.Buttons Then
            Ans += "                <Grid Grid.Column=""1"" Height=""100"" Width=""100"" Name=""FloatingPanel"" Visibility=""Visible"" Panel.ZIndex=""2"" >" & ControlChars.NewLine
        Else
            Ans += "                <Grid Grid.Column=""1"" Height=""100"" Width=""100"" Name=""FloatingPanel"" Visibility=""Hidden"" Panel.ZIndex=""2"" >" & ControlChars.NewLine
        End If
        Ans += "                    <Grid.Margin>" & ControlChars.NewLine
        Ans += "                        <Thickness Right=""-100"" Top=""-100"" />" & ControlChars.NewLine
        Ans += "                    </Grid.Margin>" & ControlChars.NewLine
        Ans += "                    <Grid.RowDefinitions>" & ControlChars.NewLine
        Ans += "                        <RowDefinition></RowDefinition>" & ControlChars.NewLine
        Ans += "                        <RowDefinition></RowDefinition>" & ControlChars.NewLine
        Ans += "                        <RowDefinition></RowDefinition>" & ControlChars.NewLine
        Ans += "                        <RowDefinition></RowDefinition>" & ControlChars.NewLine
        Ans += "                        <RowDefinition></RowDefinition>" & ControlChars.NewLine
        Ans += "                        <RowDefinition></RowDefinition>" & ControlChars.NewLine
        Ans += "                    </Grid.RowDefinitions>" & ControlChars.NewLine
        Ans += "                    <Grid.ColumnDefinitions>" & ControlChars.NewLine
        Ans += "                        <ColumnDefinition></ColumnDefinition>" & ControlChars.NewLine
        Ans += "                        <ColumnDefinition></ColumnDefinition>" & ControlChars.NewLine
        Ans += "                        <ColumnDefinition></ColumnDefinition>" & ControlChars.NewLine
        Ans += "                        <ColumnDefinition></ColumnDefinition>" & ControlChars.NewLine
        Ans += "                        <ColumnDefinition></ColumnDefinition>" & ControlChars.NewLine
        Ans += "                        <ColumnDefinition></ColumnDefinition>" & ControlChars.NewLine
        Ans += "                    </Grid.ColumnDefinitions>" & ControlChars.NewLine
        ' Eight repeat buttons on a 6x6 grid: the outer ones span four cells along each edge and
        ' the inner ones span two cells one step in, each labelled with a small glyph.
        Ans += "                    <RepeatButton Grid.Column=""1"" Grid.Row=""0"" Grid.ColumnSpan=""4"" FontSize=""7"" Content=""&#x25B2;"" />" & ControlChars.NewLine
        Ans += "                    <RepeatButton Grid.Column=""1"" Grid.Row=""5"" Grid.ColumnSpan=""4"" FontSize=""7"" Content=""&#x25BC;"" />" & ControlChars.NewLine
        Ans += "                    <RepeatButton Grid.Column=""2"" Grid.Row=""1"" Grid.ColumnSpan=""2"" FontSize=""7"" Content=""&#x02C4;"" />" & ControlChars.NewLine
        Ans += "                    <RepeatButton Grid.Column=""2"" Grid.Row=""4"" Grid.ColumnSpan=""2"" FontSize=""7"" Content=""&#x02C5;"" />" & ControlChars.NewLine
        Ans += "                    <RepeatButton Grid.Column=""0"" Grid.Row=""1"" Grid.RowSpan=""4"" FontSize=""7"" Content=""&#x25C4;"" />" & ControlChars.NewLine
        Ans += "                    <RepeatButton Grid.Column=""5"" Grid.Row=""1"" Grid.RowSpan=""4"" FontSize=""7"" Content=""&#x25BA;"" />" & ControlChars.NewLine
        Ans += "                    <RepeatButton Grid.Column=""1"" Grid.Row=""2"" Grid.RowSpan=""2"" FontSize=""7"" Content=""&#x02C2;"" />" & ControlChars.NewLine
        Ans += "                    <RepeatButton Grid.Column=""4"" Grid.Row=""2"" Grid.RowSpan=""2"" FontSize=""7"" Content=""&#x02C3;"" /> " & ControlChars.NewLine
        Ans += "                    " & ControlChars.NewLine
        ' BtnRect spans all six rows and columns and is declared last in this grid, so it is drawn
        ' on top of the buttons.
        Ans += "                    <Rectangle Grid.Column=""0"" Grid.Row=""0"" Grid.ColumnSpan=""6"" Grid.RowSpan=""6"" Name=""BtnRect"" Fill=""Transparent"" />" & ControlChars.NewLine
        Ans += "                </Grid>" & ControlChars.NewLine
        Ans += "" & ControlChars.NewLine
        Ans += "                " & ControlChars.NewLine
        Ans += "                <!-- floating Logo-->" & ControlChars.NewLine
        ' ImgLogo has no source; it is a named 50x50 image at z-index 1, above the viewports at -1
        ' and below the floating panel at 2.
        Ans += "                <Image Grid.Row=""0"" Grid.Column=""1"" Height=""50"" Width=""50"" Name=""ImgLogo"" Panel.ZIndex=""1"" />" & ControlChars.NewLine
        Ans += "" & ControlChars.NewLine
        Ans += "                <!-- Sliders -->" & ControlChars.NewLine
        ' hrs and vrs run from -180 to 180 and drive the rotation angles, in degrees, about the
        ' two camera axes.
        Ans += "                <Slider Name=""hrs"" Grid.Column=""0"" Orientation=""Vertical"" Minimum=""-180"" Maximum=""180"" Value=""0"" IsEnabled=""True""/>" & ControlChars.NewLine
        ' Pan limits are twice the stored bounds: MinT.Y = -5 and MaxT.Y = 5 give a vts range of
        ' -10 to 10. IsDirectionReversed puts the minimum at the top of this vertical slider.
        Ans += "                <Slider Name=""vts"" Grid.Column=""2"" Orientation=""Vertical"" Minimum=""" & 2 * _MinT.Y & """ Maximum=""" & 2 * _MaxT.Y & """ Value=""0"" IsEnabled=""True"" IsDirectionReversed=""True"" />" & ControlChars.NewLine
        ' Closes the nested centre grid from GridDefStr, so vrs and hts below are placed in the
        ' outer layout grid's top and bottom rows.
        Ans += "            </Grid>" & ControlChars.NewLine
        Ans += "            " & ControlChars.NewLine
        Ans += "            <Slider Name=""vrs"" Grid.Row=""0"" Orientation=""Horizontal""  Minimum=""-180"" Maximum=""180"" Value=""0"" IsEnabled=""True""/>" & ControlChars.NewLine
        Ans += "            <Slider Name=""hts"" Grid.Row=""2"" Orientation=""Horizontal""  Minimum=""" & (2 * _MinT.X) & """ Maximum=""" & (2 * _MaxT.X) & """ Value=""0"" IsEnabled=""True""/>" & ControlChars.NewLine
        Ans += "        </Grid>" & ControlChars.NewLine


        Return Ans
    End Function

    ''' <summary>
    ''' Writes a rectangle filled with the logo image at the given cell, unscaled because Stretch is
    ''' None, with a left-click MouseBinding that carries Link as its CommandTarget.
    ''' </summary>
    Private Function HyperlinkLogoStr(Link As String, ImageSource As String, GridRow As Integer, GridColumn As Integer) As String
        Dim Ans As String = ""
        Ans += "                <Rectangle x:Name=""LinkedLogo"" Grid.Row=""" & GridRow & """ Grid.Column=""" & GridColumn & """ >" & ControlChars.NewLine
        Ans += "                    <Rectangle.Fill>" & ControlChars.NewLine
        Ans += "                        <ImageBrush ImageSource=""" & ImageSource & """ Stretch=""None"" />" & ControlChars.NewLine
        Ans += "                    </Rectangle.Fill >" & ControlChars.NewLine
        Ans += "                    <Rectangle.InputBindings>" & ControlChars.NewLine
        Ans += "                        <MouseBinding Gesture=""LeftClick""  CommandTarget=""" & Link & """/>" & ControlChars.NewLine
        Ans += "                    </Rectangle.InputBindings>" & ControlChars.NewLine
        Ans += "                    <Rectangle.Margin>" & ControlChars.NewLine
        Ans += "                        <Thickness Right=""" & _LogoMargin.Right & """ Top=""" & _LogoMargin.Top & """/>" & ControlChars.NewLine
        Ans += "                    </Rectangle.Margin>" & ControlChars.NewLine
        Ans += "                </Rectangle >" & ControlChars.NewLine

        Return Ans
    End Function

    ''' <summary>
    ''' Writes one GeometryModel3D resource per mesh, keyed Geom0, Geom1 and so on, which
    ''' ViewPortStr references by the same index. Positions lists x y z for each vertex, and
    ''' TriangleIndices just counts 0 to n-1, so triangles come from the vertices in order, e.g. six
    ''' vertices give " 0 1 2 3 4 5", which is two triangles.
    ''' </summary>
    Private Function MeshGeomStr() As String
        Dim ans As String = ""
        For mshi = 0 To _Geom.Length - 1
            ans += " <GeometryModel3D x:Key=""Geom" & mshi & """ >"
            ans += "   <GeometryModel3D.Geometry>"
            ans += "        <MeshGeometry3D " & ControlChars.NewLine
            ans += "              Positions="""
            For i = 0 To _Geom(mshi).VertexLocation.Length - 1
                ans += _Geom(mshi).VertexLocation(i).X & " " & _Geom(mshi).VertexLocation(i).Y & " " & _Geom(mshi).VertexLocation(i).Z & " "
            Next i
            ans += """" & ControlChars.NewLine
            ans += "              TriangleIndices="""
            For i = 0 To _Geom(mshi).VertexLocation.Length - 1
                ans += " " & i
            Next i
            ans += """ />" & ControlChars.NewLine
            ans += "   </GeometryModel3D.Geometry>" & ControlChars.NewLine
            ' The material for mesh mshi reads Display(mshi), so a Geometry array longer than
            ' Display throws IndexOutOfRangeException here.
            ans += MaterialsStr(mshi)
            ans += " </GeometryModel3D>" & ControlChars.NewLine
        Next mshi
        Return ans
    End Function

    ''' <summary>
    ''' Builds a MaterialGroup for body i with up to three layers in this order: emissive, diffuse,
    ''' specular, each written only if its flag is set; with no flag set the group is empty. Colours
    ''' come from the keys eCol, dCol and sCol plus i, which MatColorsStr writes under the same
    ''' flags, so the flags must not change between the two calls.
    ''' </summary>
    Private Function MaterialsStr(ByVal i As Integer) As String
        Dim Ans As String = ""

        Ans += " <GeometryModel3D.Material>" & ControlChars.NewLine
        Ans += "                                   <MaterialGroup>" & ControlChars.NewLine
        If _DGeom(i).EmissiveIsEnabled Then
            Ans += "                                        <EmissiveMaterial>" & ControlChars.NewLine
            Ans += "                                            <EmissiveMaterial.Brush >" & ControlChars.NewLine
            Ans += "                                                <SolidColorBrush Color=""{StaticResource eCol" & i & "}"" />" & ControlChars.NewLine
            Ans += "                                            </EmissiveMaterial.Brush>" & ControlChars.NewLine
            Ans += "                                        </EmissiveMaterial>" & ControlChars.NewLine
        End If

        If _DGeom(i).DiffuseIsEnabled Then
            Ans += "                                        <DiffuseMaterial>" & ControlChars.NewLine
            Ans += "                                            <DiffuseMaterial.Brush>" & ControlChars.NewLine
            ' Only the diffuse layer carries the body's Opacity on its brush; the other layers are
            ' written at full opacity.
            Ans += "                                                <SolidColorBrush Color=""{StaticResource dCol" & i & "}"" Opacity=""" & _DGeom(i).Opacity & """/>" & ControlChars.NewLine
            Ans += "                                            </DiffuseMaterial.Brush>" & ControlChars.NewLine
            Ans += "                                        </DiffuseMaterial>" & ControlChars.NewLine
        End If
        
        If _DGeom(i).SpecularIsEnabled Then
            ' SpecularPwr is written directly as SpecularPower.
            Ans += "                                        <SpecularMaterial SpecularPower=""" & _DGeom(i).SpecularPwr & """>" & ControlChars.NewLine
            Ans += "                                            <SpecularMaterial.Brush>" & ControlChars.NewLine
            Ans += "                                                <SolidColorBrush Color=""{StaticResource sCol" & i & "}"" />" & ControlChars.NewLine
            Ans += "                                            </SpecularMaterial.Brush>" & ControlChars.NewLine
            Ans += "                                        </SpecularMaterial>" & ControlChars.NewLine
        End If
        
        Ans += "                                        </MaterialGroup>" & ControlChars.NewLine
        Ans += "                                </GeometryModel3D.Material>" & ControlChars.NewLine

        Return Ans
    End Function

    ''' <summary>
    ''' Writes one Color resource per enabled layer of each body, keyed by layer letter plus body
    ''' index; e.g. body 2 with specular and diffuse enabled gives sCol2 and dCol2 but no eCol2. The
    ''' loop follows Display's length, not Geometry's.
    ''' </summary>
    Private Function MatColorsStr() As String
        Dim ans As String = ""
        Dim c As Color
        For cc = 0 To _DGeom.Length - 1
            If _DGeom(cc).SpecularIsEnabled Then
                c = _DGeom(cc).SpecularMat.Color
                ans += "        <Color x:Key=""sCol" & cc & """ A=""" & c.A & """ R=""" & c.R & """ G=""" & c.G & """ B=""" & c.B & """/>" & ControlChars.NewLine
                c = nothing
            End If
            If _DGeom(cc).EmissiveIsEnabled Then
                c = _DGeom(cc).EmissiveMat.Color
                ans += "        <Color x:Key=""eCol" & cc & """ A=""" & c.A & """ R=""" & c.R & """ G=""" & c.G & """ B=""" & c.B & """/>" & ControlChars.NewLine
                c = Nothing
            End If
            If _DGeom(cc).DiffuseIsEnabled Then
                c = _DGeom(cc).DiffuseMat.Color
                ans += "        <Color x:Key=""dCol" & cc & """ A=""" & c.A & """ R=""" & c.R & """ G=""" & c.G & """ B=""" & c.B & """/>" & ControlChars.NewLine
                c = nothing
            End If
        Next cc
        Return ans
    End Function

    ''' <summary>
    ''' Builds a keyed ModelVisual3D resource holding one light set: L1 with the stereo lights when
    ''' UseAltLights is set, L0 with the main lights otherwise. Each colour is R, G and B as
    ''' two-digit hex, e.g. R=10, G=200, B=0 gives #0AC800.
    ''' </summary>
    Private Function LightsStr(ByVal UseAltLights As Boolean) As String
        Dim Ans As String = ""
        Dim data As Lights
        Dim TextHeader As String
        If UseAltLights Then
            data = _SLights
            TextHeader = "L1"
        Else
            data = _Lights
            TextHeader = "L0"
        End If

        Ans += "            <ModelVisual3D x:Key=""" & TextHeader & """ >" & ControlChars.NewLine
        Ans += "                <ModelVisual3D.Content>" & ControlChars.NewLine
        Ans += "                    <Model3DGroup>" & ControlChars.NewLine
        For i As Integer = 0 To data.AmbientLights.Length() - 1
            Ans += "                        <AmbientLight Color=""#" & Hex(data.AmbientLights(i).R).PadLeft(2, "0"c) & Hex(data.AmbientLights(i).G).PadLeft(2, "0"c) & Hex(data.AmbientLights(i).B).PadLeft(2, "0"c) & """ />" & ControlChars.NewLine
        Next
        For i As Integer = 0 To data.DirectionalLights.Length() - 1
            Ans += "                        <DirectionalLight Color=""#" & Hex(data.DirectionalLights(i).Color.R).PadLeft(2, "0"c) & Hex(data.DirectionalLights(i).Color.G).PadLeft(2, "0"c) & Hex(data.DirectionalLights(i).Color.B).PadLeft(2, "0"c) & """ Direction=""" & data.DirectionalLights(i).Direction.X & "," & data.DirectionalLights(i).Direction.Y & "," & data.DirectionalLights(i).Direction.Z & """ />" & ControlChars.NewLine
        Next
        Ans += "                    </Model3DGroup>" & ControlChars.NewLine
        Ans += "                </ModelVisual3D.Content>" & ControlChars.NewLine
        Ans += "            </ModelVisual3D>" & ControlChars.NewLine
        Return Ans
    End Function

    ''' <summary>
    ''' Writes one Viewport3D: a visual holding every mesh by its Geom key, a second visual holding
    ''' the chosen light set, and a camera. Element names depend on UseAltLights (vp1/VisMod or
    ''' vp2/VisMod2), so the main and stereo viewports can coexist, and Panel.ZIndex -1 keeps the
    ''' viewport behind the logo and the floating panel.
    ''' </summary>
    Private Function ViewPortStr(ByVal UsePerspective As Boolean, Opacity As Double, ByVal UseAltLights As Boolean, Optional ByVal FOV As Single = 45) As String
        Dim Ans As String = ""
        Dim data As Lights
        If UseAltLights Then
            data = _SLights
        Else
            data = _Lights
        End If

        Ans += "        <Viewport3D Name=""" & If(UseAltLights, "vp2", "vp1") & """ Opacity=""" & Opacity & """ Grid.Row=""1"" Grid.Column=""1"" Panel.ZIndex=""-1"">" & ControlChars.NewLine
        Ans += "            <ModelVisual3D x:Name=""" & If(UseAltLights, "VisMod2", "VisMod") & """>" & ControlChars.NewLine
        Ans += "                <ModelVisual3D.Content>" & ControlChars.NewLine
        Ans += "                    <Model3DGroup>" & ControlChars.NewLine
        ' Meshes are pulled in by StaticResource key, so both viewports share the same geometry
        ' resources instead of each declaring its own.
        For mshi = 0 To _Geom.Length - 1
            Ans += "                        <StaticResource ResourceKey=""Geom" & mshi & """ />" & ControlChars.NewLine
        Next mshi
        Ans += "                    </Model3DGroup>" & ControlChars.NewLine
        Ans += "                </ModelVisual3D.Content>" & ControlChars.NewLine
        Ans += "            </ModelVisual3D>" & ControlChars.NewLine
        Ans += "" & ControlChars.NewLine
        Ans += "            <ModelVisual3D>" & ControlChars.NewLine
        Ans += "                <ModelVisual3D.Content>" & ControlChars.NewLine
        Ans += "                    <Model3DGroup>" & ControlChars.NewLine

        ' Lights are written inline in the same format as LightsStr: hex RGB without alpha, and
        ' each direction as x,y,z.
        For i As Integer = 0 To data.AmbientLights.Length() - 1
            Ans += "                        <AmbientLight Color=""#" & Hex(data.AmbientLights(i).R).PadLeft(2, "0"c) & Hex(data.AmbientLights(i).G).PadLeft(2, "0"c) & Hex(data.AmbientLights(i).B).PadLeft(2, "0"c) & """ />" & ControlChars.NewLine
        Next
        For i As Integer = 0 To data.DirectionalLights.Length() - 1
            Ans += "                        <DirectionalLight Color=""#" & Hex(data.DirectionalLights(i).Color.R).PadLeft(2, "0"c) & Hex(data.DirectionalLights(i).Color.G).PadLeft(2, "0"c) & Hex(data.DirectionalLights(i).Color.B).PadLeft(2, "0"c) & """ Direction=""" & data.DirectionalLights(i).Direction.X & "," & data.DirectionalLights(i).Direction.Y & "," & data.DirectionalLights(i).Direction.Z & """ />" & ControlChars.NewLine
        Next
        Ans += "                    </Model3DGroup>" & ControlChars.NewLine
        Ans += "                </ModelVisual3D.Content>" & ControlChars.NewLine
        Ans += "            </ModelVisual3D>" & ControlChars.NewLine
        Ans += "" & ControlChars.NewLine
        Ans += "            <Viewport3D.Camera>" & ControlChars.NewLine
        ' The camera starts at the stored location and direction with a fixed up vector of 0 1 0.
        ' Its transform group applies, in order, a rotation by hrs about the negated YAxis, a
        ' rotation by vrs about the negated XAxis, and a translation by hts and vts, all through
        ' element-name bindings, so the sliders move the camera, not the model.
        If UsePerspective Then
            Ans += "                <PerspectiveCamera Position=""" & _CameraLoc.X & "," & _CameraLoc.Y & "," & _CameraLoc.Z & """" & ControlChars.NewLine
            Ans += "                                   LookDirection=""" & _CameraDir.X & "," & _CameraDir.Y & "," & _CameraDir.Z & """" & ControlChars.NewLine
            Ans += "                                   UpDirection=""0 1 0""" & ControlChars.NewLine
            Ans += "                                   FieldOfView=""" & FOV & """>" & ControlChars.NewLine
            Ans += "                   <PerspectiveCamera.Transform>" & ControlChars.NewLine
            Ans += "                      <Transform3DGroup>" & ControlChars.NewLine

            Ans += "                       <RotateTransform3D>" & ControlChars.NewLine
            Ans += "                          <RotateTransform3D.Rotation>" & ControlChars.NewLine
            Ans += "                              <AxisAngleRotation3D" & ControlChars.NewLine
            ' Negating the axis turns a positive slider angle into a rotation the opposite way
            ' about the stored axis.
            Ans += "                                  Axis=""" & -1.0 * _YAxis.X & " " & -1.0 * _YAxis.Y & " " & -1.0 * _YAxis.Z & """ " & ControlChars.NewLine
            Ans += "                                  Angle=""{Binding ElementName=hrs, Path=Value}"" />" & ControlChars.NewLine
            Ans += "                          </RotateTransform3D.Rotation>" & ControlChars.NewLine
            Ans += "                      </RotateTransform3D>" & ControlChars.NewLine

            Ans += "                      <RotateTransform3D>" & ControlChars.NewLine
            Ans += "                          <RotateTransform3D.Rotation>" & ControlChars.NewLine
            Ans += "                              <AxisAngleRotation3D" & ControlChars.NewLine
            Ans += "                                  Axis=""" & -1.0 * _XAxis.X & " " & -1.0 * _XAxis.Y & " " & -1.0 * _XAxis.Z & """ " & ControlChars.NewLine
            Ans += "                                  Angle=""{Binding ElementName=vrs, Path=Value}"" />" & ControlChars.NewLine
            Ans += "                          </RotateTransform3D.Rotation>" & ControlChars.NewLine
            Ans += "                      </RotateTransform3D>" & ControlChars.NewLine

            Ans += "                       <TranslateTransform3D" & ControlChars.NewLine
            Ans += "                                  OffsetX=""{Binding ElementName=hts, Path=Value}""" & ControlChars.NewLine
            Ans += "                                  OffsetY=""{Binding ElementName=vts, Path=Value}""" & ControlChars.NewLine
            Ans += "                       />" & ControlChars.NewLine
            Ans += "                     </Transform3DGroup>" & ControlChars.NewLine
            Ans += "                  </PerspectiveCamera.Transform>" & ControlChars.NewLine
            Ans += "              </PerspectiveCamera>" & ControlChars.NewLine
            Ans += "" & ControlChars.NewLine
        Else
            ' The orthographic branch mirrors the perspective one without a field of view; both
            ' calls in WriteXAMLFile pass True, so only the perspective branch reaches the written
            ' file.
            Ans += "                <OrthographicCamera Position=""" & _CameraLoc.X & "," & _CameraLoc.Y & "," & _CameraLoc.Z & """" & ControlChars.NewLine
            Ans += "                                   LookDirection=""" & _CameraDir.X & "," & _CameraDir.Y & "," & _CameraDir.Z & """" & ControlChars.NewLine
            Ans += "                                   UpDirection=""0 1 0""" & ControlChars.NewLine
            Ans += "                   <OrthographicCamera.Transform>" & ControlChars.NewLine
            Ans += "                      <Transform3DGroup>" & ControlChars.NewLine

            Ans += "                       <RotateTransform3D>" & ControlChars.NewLine
            Ans += "                          <RotateTransform3D.Rotation>" & ControlChars.NewLine
            Ans += "                              <AxisAngleRotation3D" & ControlChars.NewLine
            Ans += "                                  Axis=""" & -1.0 * _YAxis.X & " " & -1.0 * _YAxis.Y & " " & -1.0 * _YAxis.Z & """ " & ControlChars.NewLine
            Ans += "                                  Angle=""{Binding ElementName=hrs, Path=Value}"" />" & ControlChars.NewLine
            Ans += "                          </RotateTransform3D.Rotation>" & ControlChars.NewLine
            Ans += "                      </RotateTransform3D>" & ControlChars.NewLine

            Ans += "                      <RotateTransform3D>" & ControlChars.NewLine
            Ans += "                          <RotateTransform3D.Rotation>" & ControlChars.NewLine
            Ans += "                              <AxisAngleRotation3D" & ControlChars.NewLine
            Ans += "                                  Axis=""" & -1.0 * _XAxis.X & " " & -1.0 * _XAxis.Y & " " & -1.0 * _XAxis.Z & """ " & ControlChars.NewLine
            Ans += "                                  Angle=""{Binding ElementName=vrs, Path=Value}"" />" & ControlChars.NewLine
            Ans += "                          </RotateTransform3D.Rotation>" & ControlChars.NewLine
            Ans += "                      </RotateTransform3D>" & ControlChars.NewLine

            Ans += "                       <TranslateTransform3D" & ControlChars.NewLine
            Ans += "                                  OffsetX=""{Binding ElementName=hts, Path=Value}""" & ControlChars.NewLine
            Ans += "                                  OffsetY=""{Binding ElementName=vts, Path=Value}""" & ControlChars.NewLine
            Ans += "                       />" & ControlChars.NewLine
            Ans += "                     </Transform3DGroup>" & ControlChars.NewLine
            Ans += "                  </OrthographicCamera.Transform>" & ControlChars.NewLine
            Ans += "              </OrthographicCamera>" & ControlChars.NewLine
            Ans += "" & ControlChars.NewLine
        End If
        Ans += "            </Viewport3D.Camera>" & ControlChars.NewLine
        Ans += "        </Viewport3D>" & ControlChars.NewLine

        Return Ans
    End Function
End Class
