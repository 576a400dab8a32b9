' Reads mesh geometry from several text formats into the window's model state and hands it on to
' the shared conversion steps. The line-based X3D reader fills OBJ with vertices and
' reversed-winding faces, splits them into triangles, converts units from the OBJ import unit and
' groups bodies. The CFE reader builds VolMesh from fixed-width element and vertex records and
' then draws its surface. The point-grid reader sends points through a preview dialog that yields
' STL facets, which follow the STL path of unit conversion, STLtoOBJ and FindOBJBodies. Every
' reader reports its result through StatusUpdate, with text translated by LANG and units taken
' from CFG.
Option Compare Text
Option Explicit On
Option Strict On
Imports Microsoft.Win32
Imports System.Xml
Imports System.Windows.Media.Media3D

Partial Public Class f
  Inherits System.Windows.Window

  Dim Vertices() As Vertex
  Dim Edges() As EdgeGeom
  Dim Text() As Label3D
  ''' <summary>
  ''' Facet array from the last STL-type import; LoadPointGridData replaces it and LoadX3D_NEW only
  ''' converts it when it holds at least one facet.
  ''' </summary>
  Dim STL() As STLData
  ''' <summary>
  ''' Target of LoadX3D, which resizes its Vertex, Body and Color arrays, so it must already exist
  ''' before that call.
  ''' </summary>
  Public OBJ As OBJBody
  ''' <summary>
  ''' Set by LoadCFE from the accepted vertices and elements.
  ''' </summary>
  Public VolMesh As Mesh
  ''' <summary>
  ''' Shared settings supplying the import units (STL and OBJ) and the working unit passed to
  ''' ModifyUnits.
  ''' </summary>
  Public Shared CFG As ExternalSettings
  Public Shared LANG As moduleLANG.LanguageData

#Region "LoadX3D"
  ''' <summary>
  ''' Walks the children of /X3D/Scene in an XmlDocument. For each Transform element it reads
  ''' translation, rotation and scale, then does the same for Transform elements one level below it.
  ''' For the Scene it reads a "type" attribute. Every level has its own empty Catch, so a bad node
  ''' only stops the level it is in.
  ''' </summary>
  Private Sub LoadX3D_NEW(ByRef FileName As String)
    Dim Delimiter() As Char = {" "c, ","c}
    Dim DelimiterS() As String = {"=", " "}
    ' The two markers become  =" and a space followed by a quote, the same pair LoadX3D uses to
    ' take attribute quotes off a line.
    DelimiterS(0) &= Chr(34)
    DelimiterS(1) &= Chr(34)
    Dim SortedList As New ArrayList
    Dim FacetList As New ArrayList
    Dim ScaleFactor() As Double = {1.0, 1.0, 1.0}
    Try
      Dim xdoc As New XmlDocument()
      xdoc.Load(FileName)
      Dim Nodes As XmlNodeList
      ' XPath is case-sensitive, so only elements named exactly X3D and Scene match; otherwise the
      ' loop has nothing to visit.
      Nodes = xdoc.SelectNodes("/X3D/Scene")
      For Each pNode As XmlNode In Nodes
        Try
          For Each pNode1 As XmlNode In pNode
            Try
              ' Comments or text children fail this cast; the Catch below then skips that child
              ' and the loop moves to the next sibling.
              Dim NameStr As String = CType(pNode1, XmlElement).Name
              If NameStr.ToLower = "transform" Then
                For i = 0 To pNode1.Attributes.Count - 1
                  Dim ParamNodes As XmlAttributeCollection = pNode1.Attributes
                  Select Case ParamNodes.Item(i).Name.ToLower
                    Case "translation"
                      Dim str As String = ParamNodes.Item(i).Value
                      Try
                        Dim v As Vector3D = Vector3D.Parse(str)
                      Catch ex As Exception

                      End Try
                    Case "rotation"
                      Dim str As String = ParamNodes.Item(i).Value
                      Try
                        Dim q As Quaternion = Quaternion.Parse(str)
                      Catch ex As Exception

                      End Try
                    Case "scale"
                      Dim str As String = ParamNodes.Item(i).Value
                      Try
                        ' Numbers are split on spaces or semicolons and read in the current
                        ' culture. "2 3 4" gives {2,3,4}; "2" and "2 3" both give {2,2,2}, because
                        ' fewer than three values copy the first. If nothing parses, the factor
                        ' goes back to {1,1,1}. A fourth number indexes past the array, and the
                        ' empty Catch keeps the first three.
                        Dim strtmp() As String = str.Split(New Char() {" "c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
                        Dim k As Integer = 0
                        For j As Integer = 0 To strtmp.Length - 1
                          Dim ltmp As Double
                          If Double.TryParse(strtmp(j), ltmp) Then
                            ScaleFactor(k) = ltmp
                            k += 1
                          End If
                        Next
                        If k < 1 Then
                          ScaleFactor = {1.0, 1.0, 1.0}
                        Else
                          If k < 3 Then
                            ScaleFactor = {ScaleFactor(0), ScaleFactor(0), ScaleFactor(0)}
                          End If
                        End If
                      Catch ex As Exception

                      End Try
                  End Select
                Next

                ' Same attribute handling for nested Transform children, writing into the same
                ' ScaleFactor, so an inner scale replaces the outer one. A non-element child
                ' throws here and ends the whole outer Transform through the Catch at its level.
                For Each pNode2 As XmlNode In pNode1
                  NameStr = CType(pNode2, XmlElement).Name
                  If NameStr.ToLower <> "indexedfaceset" Then
                    If NameStr.ToLower = "transform" Then
                      For i = 0 To pNode2.Attributes.Count - 1
                        Dim ParamNodes As XmlAttributeCollection = pNode2.Attributes
                        Select Case ParamNodes.Item(i).Name.ToLower
                          Case "translation"
                            Dim str As String = ParamNodes.Item(i).Value
                            Try
                              Dim v As Vector3D = Vector3D.Parse(str)
                            Catch ex As Exception

                            End Try
                          Case "rotation"
                            Dim str As String = ParamNodes.Item(i).Value
                            Try
                              Dim q As Quaternion = Quaternion.Parse(str)
                            Catch ex As Exception

                            End Try
                          Case "scale"
                            Dim str As String = ParamNodes.Item(i).Value
                            Try
                              Dim strtmp() As String = str.Split(New Char() {" "c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
                              Dim k As Integer = 0
                              For j As Integer = 0 To strtmp.Length - 1
                                Dim ltmp As Double
                                If Double.TryParse(strtmp(j), ltmp) Then
                                  ScaleFactor(k) = ltmp
                                  k += 1
                                End If
                              Next
                              If k < 1 Then
                                ScaleFactor = {1.0, 1.0, 1.0}
                              Else
                                If k < 3 Then
                                  ScaleFactor = {ScaleFactor(0), ScaleFactor(0), ScaleFactor(0)}
                                End If
                              End If
                            Catch ex As Exception

                            End Try
                        End Select
                      Next
                    End If
                  End If
                Next
              End If
            Catch ex As Exception

            End Try
          Next
          ' When the Scene has no "type" attribute, Attr is Nothing and reading Value throws,
          ' which the Scene-level Catch absorbs.
          Dim Attr As XmlNode = pNode.Attributes.GetNamedItem("type")
          Dim TypeStr As String = Attr.Value
          Select Case TypeStr
            Case "lang"
              Dim LabelStr As String = pNode.ChildNodes.Item(0).InnerText
              Dim ContentStr As String = pNode.ChildNodes.Item(1).InnerText
          End Select
        Catch ex As Exception

        End Try
      Next
    Catch ex As Exception

    End Try
    ' FacetList.Count is reported whether the XML parse succeeded or not, because every failure is
    ' caught above.
    StatusUpdate(LANG.Translate("Loaded", " ") & FacetList.Count & " " & LANG.Translate("Facets"), True)
    ' Conversion to bodies runs only when this load produced facets and they exist in STL.
    If FacetList.Count >= 1 AndAlso STL IsNot Nothing AndAlso STL.Length >= 1 Then
      ' STL facets are converted from the STL import unit to the work unit before STLtoOBJ turns
      ' them into surfaces for FindOBJBodies.
      ModifyUnits(CFG.STLImportUnit, CFG.WorkUnits, MeshSource.STL)
      Dim CADSurfs As ArrayList = STLtoOBJ(True)
      FindOBJBodies(CADSurfs)
    End If
  End Sub

  ''' <summary>
  ''' Scans the file line by line with no XML parser. Index lines following an "&lt;indexedfaceset"
  ''' line become faces. After a face set has been seen, the lines of a "coordinate def" block
  ''' become vertices. The result is loaded into OBJ as one body and then passed through
  ''' triangulation, unit conversion and body detection.
  ''' </summary>
  Private Sub LoadX3D(ByRef FileName As String)
    Dim sr As IO.StreamReader = New IO.StreamReader(FileName)
    Dim LineStr As String
    Dim facet_flag As Boolean = False
    Dim ltmp1, ltmp2, ltmp3 As Double
    Dim strtmp() As String
    Dim iListCoords() As Integer
    Dim Delimiter() As Char = {" "c, ","c}
    Dim DelimiterS() As String = {"=", " "}
    ' Markers  =" and a space plus a quote: the first is rewritten as "= " and the second is
    ' deleted, so a value's opening quote leaves the line.
    DelimiterS(0) &= Chr(34)
    DelimiterS(1) &= Chr(34)
    Dim CoordList As New ArrayList
    Dim SortedList As New ArrayList
    Dim commaflag As Boolean = False
    ' True when the current culture writes 0.1 as "0,1". Coordinate tokens then have periods
    ' changed to commas so that Double.TryParse, which uses the current culture, reads them.
    If Format(0.1F, "0.0") = "0,1" Then commaflag = True
    Try
      Do
        LineStr = sr.ReadLine()
        If InStr(LineStr.ToLower, "<indexedfaceset", CompareMethod.Text) > 0 Then
          facet_flag = True
          Do
            LineStr = sr.ReadLine()
            ' For example coordIndex="0 1 2 -1 becomes coordIndex= 0 1 2 -1, with no quote left,
            ' so the line is parsed instead of ending the block.
            If InStr(LineStr, DelimiterS(0), CompareMethod.Text) > 0 Then
              LineStr = LineStr.Replace(DelimiterS(0), "= ")
              LineStr = LineStr.Replace(DelimiterS(1), "")
            End If
            ' A line that still holds a quote, such as the one closing the attribute, or one
            ' naming normalIndex, ends the index block and is not itself parsed.
            If InStr(LineStr, Chr(34), CompareMethod.Text) > 0 _
            OrElse InStr(LineStr.ToLower, "normalindex", CompareMethod.Text) > 0 Then
              Exit Do
            Else
              strtmp = LineStr.Split(Delimiter, StringSplitOptions.RemoveEmptyEntries)
              ' Drops the last token of each index line, the -1 that closes a face in X3D
              ' coordIndex. Blank lines are skipped.
              If strtmp.Length = 0 Then Continue Do
              ReDim Preserve strtmp(0 To strtmp.Length - 2)
              ' When the count is not a multiple of three, non-integer tokens such as
              ' "coordIndex=" are filtered out; "coordIndex= 0 1 2" shrinks to {0,1,2}.
              If Not strtmp.Length Mod 3 = 0 Then
                Dim lisnTmp As New List(Of String)
                For k As Integer = 0 To strtmp.Length - 1
                  Dim intTmp As Integer
                  If Integer.TryParse(strtmp(k), intTmp) = True Then
                    lisnTmp.Add(strtmp(k))
                  End If
                Next
                ReDim strtmp(0 To lisnTmp.Count - 1)
                lisnTmp.CopyTo(strtmp)
              End If
              If strtmp.Length = 0 Then Exit Do
              ' Each face, closed by -1 or the line end, keeps its first index and reverses the
              ' rest, which flips the winding, so "4 7 9 -1" becomes {4, 9, 7}.
              Dim faceTmp As New List(Of Integer)
              ' The loop runs one step past the last token so that a face still open at the line
              ' end is flushed like one closed by -1.
              For fi As Integer = 0 To strtmp.Length
                If fi = strtmp.Length OrElse CInt(strtmp(fi)) = -1 Then
                  ' Runs of fewer than three indices make no face and are dropped.
                  If faceTmp.Count >= 3 Then
                    ReDim iListCoords(0 To faceTmp.Count - 1)
                    iListCoords(0) = faceTmp(0)
                    For m As Integer = 1 To faceTmp.Count - 1
                      iListCoords(m) = faceTmp(faceTmp.Count - m) 'reverse vertex sequence
                    Next
                    SortedList.Add(iListCoords)
                  End If
                  faceTmp = New List(Of Integer)
                Else
                  faceTmp.Add(CInt(strtmp(fi)))
                End If
              Next
            End If
          Loop Until sr.EndOfStream
        Else
          If InStr(LineStr.ToLower, "coordinate def", CompareMethod.Text) > 0 Then
            ' Coordinates are collected only after an indexedfaceset line has set facet_flag; an
            ' earlier coordinate block is ignored.
            If facet_flag Then
              Do
                strtmp = LineStr.Split(Delimiter, StringSplitOptions.RemoveEmptyEntries)
                ' Non-numeric tokens are dropped when the count is not a multiple of three. Only
                ' the first three remaining numbers on a line make a vertex, and lines with fewer
                ' are skipped.
                If Not strtmp.Length Mod 3 = 0 Then
                  Dim lisnTmp As New List(Of String)
                  For k As Integer = 0 To strtmp.Length - 1
                    Dim dblTmp As Double
                    If Double.TryParse(strtmp(k), dblTmp) = True Then
                      lisnTmp.Add(strtmp(k))
                    End If
                  Next
                  ReDim strtmp(0 To lisnTmp.Count - 1)
                  lisnTmp.CopyTo(strtmp)
                End If
                If strtmp.Length > 2 Then
                  If commaflag Then
                    strtmp(0) = strtmp(0).Replace(".", ",")
                    strtmp(1) = strtmp(1).Replace(".", ",")
                    strtmp(2) = strtmp(2).Replace(".", ",")
                  End If
                  If Double.TryParse(strtmp(0), ltmp1) = True _
                  AndAlso Double.TryParse(strtmp(1), ltmp2) = True _
                  AndAlso Double.TryParse(strtmp(2), ltmp3) = True Then
                    CoordList.Add(New System.Windows.Media.Media3D.Point3D(ltmp1, ltmp2, ltmp3))
                  End If
                End If
                LineStr = sr.ReadLine()
                If InStr(LineStr, DelimiterS(0), CompareMethod.Text) > 0 Then
                  LineStr = LineStr.Replace(DelimiterS(0), "= ")
                  LineStr = LineStr.Replace(DelimiterS(1), "")
                End If
              Loop Until InStr(LineStr, Chr(34), CompareMethod.Text) > 0 OrElse sr.EndOfStream
            End If
          End If
        End If
      Loop Until sr.EndOfStream
    Catch ex As Exception
      ' The reader is closed before the exception goes on to the caller, because the normal close
      ' below is never reached.
      sr.Close()
      Throw
    End Try
    StatusUpdate(LANG.Translate("Loaded", " ") & SortedList.Count & " " & LANG.Translate("Facets"), True)
    sr.Close()

    ' Vertices keep file order, so coordIndex values index OBJ.Vertex directly. An empty list
    ' gives an empty array.
    ReDim OBJ.Vertex(0 To CoordList.Count - 1)
    For i As Integer = 0 To CoordList.Count - 1
      OBJ.Vertex(i) = CType(CoordList(i), System.Windows.Media.Media3D.Point3D)
    Next
    ReDim OBJ.Body(0)
    ReDim OBJ.Body(0).Facet(0 To SortedList.Count - 1)
    For i As Integer = 0 To SortedList.Count - 1
      OBJ.Body(0).Facet(i).Vertices = CType(SortedList(i), Integer())
    Next
    ' One colour per vertex, all light blue.
    ReDim OBJ.Color(0 To CoordList.Count - 1)
    For i As Integer = 0 To OBJ.Color.Length - 1
      OBJ.Color(i) = System.Windows.Media.Colors.LightBlue
    Next

    ' Faces may have more than three vertices, so they are split into triangles before units are
    ' converted from the OBJ import unit; FindOBJBodies gets Nothing here, unlike the STL path.
    QuadOBJtoTris()
    ModifyUnits(CFG.OBJImportUnit, CFG.WorkUnits, MeshSource.OBJ)
    FindOBJBodies(Nothing)
  End Sub

#End Region

#Region "LoadUNV"
  ''' <summary>
  ''' Reads a UNV file. The first line whose text before any '#' parses as a positive integer is
  ''' taken as the block header, and it must be 2411. Node records then follow as pairs of lines.
  ''' </summary>
  Private Sub LoadUNV(ByRef FileName As String)
    Dim sr As IO.StreamReader = New IO.StreamReader(FileName)
    Dim LineStr As String = ""
    Dim ValStr As String = ""
    Dim cdata() As String
    Dim inode As Integer
    Dim lNumber As Integer
    Dim blockID As Integer
    Dim ittmp As Integer
    Dim ichecktmp As Integer
    Dim counter As Integer
    Dim ielement As Integer
    Dim iind As Integer
    Dim wflag As Boolean = False

    Do
      Dim isblank1 As Boolean = False
      LineStr = sr.ReadLine()
      cdata = LineStr.Split(New Char() {"#"c}, StringSplitOptions.RemoveEmptyEntries)
      ' counter only grows on lines holding a '#' between other text, and after 100 of them the
      ' header search gives up.
      If cdata.Length > 1 Then isblank1 = True

      ' The block separator -1 parses but is not positive, so the search goes on past it.
      If cdata.Length > 0 AndAlso Integer.TryParse(Mid(cdata(0), 1), ichecktmp) Then
        If ichecktmp > 0 Then
          wflag = True
          Exit Do
        End If
      End If
      If isblank1 Then counter += 1
    Loop Until sr.EndOfStream OrElse counter > 100
    If wflag = False OrElse ichecktmp <> 2411 Then
      StatusUpdate(LANG.Translate("File does not appear to be valid"), True)
      sr.Close()
      Exit Sub
    End If

    ' Nodes are stored at the index of their own label, so the array has gaps; IsUsed marks the
    ' filled slots.
    Dim Node(0 To 100000) As Verts
    inode = 0
    Do
      LineStr = sr.ReadLine()
      ValStr = sr.ReadLine()
      ' The first line of each pair has the label in columns 1-10 and a value in 31-40 stored as
      ' Tag; the second line holds the coordinates. A label of -1 ends the block.
      If Integer.TryParse(Mid(LineStr, 1, 10), lNumber) Then
        If lNumber = -1 Then Exit Do
        If Int32.TryParse(Mid(LineStr, 31, 10), iind) Then
          ' A label past the current size grows the array to that label plus 10000, keeping
          ' earlier nodes.
          If lNumber < Node.Length - 1 Then
            inode = lNumber
          Else
            inode = lNumber
            ReDim Preserve Node(0 To inode + 10000)
          End If
          ' ittmp keeps the highest label seen, and the array is cut back to it after the block.
          If inode > ittmp Then ittmp = inode
          Node(inode).IsUsed = True
          Node(inode).Tag = iind
          ' For example "1.5D+02" becomes "1.5E+02", which Single.TryParse reads in the current
          ' culture.
          ValStr = ValStr.Replace("D", "E") 'convert from FORTRAN exponent
          ValStr = ValStr.Replace(",", " ")
          ValStr = ValStr.Replace(";", " ")
          cdata = ValStr.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
          Dim valX, valY, valZ As Single
          If cdata.Length > 2 Then
            If Single.TryParse(cdata(0), valX) _
            AndAlso Single.TryParse(cdata(1), valY) _
            AndAlso Single.TryParse(cdata(2), valZ) Then
              Node(inode).Loc = New Point3Ds(valX, valY, valZ)
            End If
          End If
        End If
      End If
    Loop Until sr.EndOfStream

    ReDim Preserve Node(0 To ittmp)
    Dim Elem(0 To 100000) As Elements
    ittmp = 0
    inode = 0
    Do
      LineStr = sr.ReadLine()
      ValStr = sr.ReadLine()
      If Integer.TryParse(Mid(LineStr, 1, 10), lNumber) Then
        If LineStr.Length <= 60 OrElse Integer.TryParse(Mid(LineStr, 51, 10), blockID) Then
          Dim vertextmp(0 To 19) As Integer
          Select Case blockID
            Case 2

            Case 3

            Case 4

            Case 5

            Case 6

            Case 7

            Case 8

          End Select
          MsgBox("TODO")
          sr.Close()
          Exit Sub
        End If
      End If
    Loop Until sr.EndOfStream
    sr.Close()

  End Sub
  ''' <summary>
  ''' Reads a fixed-width CFE file. A header line gives the vertex and element counts; after it come
  ''' that many element lines and then vertex lines. Accepted records form the new VolMesh, and its
  ''' surface representation is rebuilt.
  ''' </summary>
  Private Sub LoadCFE(ByVal FileName As String)
    Dim sr As IO.StreamReader = New IO.StreamReader(FileName)
    Dim LineStr As String = ""
    Dim numVert, numElem As Integer
    Dim Verts() As Verts
    Dim Elems() As Elements
    Dim filelock As Boolean
    Dim iNode(0 To 2) As Integer
    Dim x, y, z As Double
    Dim eod(0 To 4) As Boolean
    Dim itmp, ival As Integer

    Dim cdata() As String
    Dim curVert, curElem, corrupt, counter As Integer
    filelock = False
    Do
      Dim isblank As Boolean = False
      LineStr = sr.ReadLine()
      cdata = LineStr.Split(New Char() {"#"c}, StringSplitOptions.RemoveEmptyEntries)
      If cdata.Length > 1 Then isblank = True

      ' A header needs at least 20 characters so that both 10-character count fields exist;
      ' shorter lines are skipped without counting toward the 100-line limit.
      If cdata.Length = 0 OrElse cdata(0).Length < 20 Then
      Else
        If Integer.TryParse(Mid(cdata(0), 1, 10), numVert) Then
          If Integer.TryParse(Mid(cdata(0), 11, 10), numElem) Then
            filelock = True
            Exit Do
          End If
        End If
        If isblank Then counter += 1
      End If
    Loop Until sr.EndOfStream OrElse counter > 100
    If filelock = False Then
      StatusUpdate(LANG.Translate("File does not appear to be valid"), True)
      sr.Close()
      Exit Sub
    End If
    ' Each record needs at least one byte, so counts whose sum exceeds the file length, or any
    ' negative count, are rejected before the arrays are sized.
    If numVert < 0 OrElse numElem < 0 _
    OrElse CLng(numVert) + CLng(numElem) > sr.BaseStream.Length Then
      StatusUpdate(LANG.Translate("File does not appear to be valid"), True)
      sr.Close()
      Exit Sub
    End If

    ReDim Verts(0 To numVert - 1)
    ReDim Elems(0 To numElem - 1)
    curVert = 0
    curElem = 0
    corrupt = 0
    Do
      LineStr = sr.ReadLine()
      ' itmp counts records read, so the first numElem lines after the header are element lines
      ' and the rest are vertex lines.
      If itmp < Elems.Length Then
        eod(0) = Integer.TryParse(Mid(LineStr, 1, 10), iNode(0))
        eod(1) = Integer.TryParse(Mid(LineStr, 11, 10), iNode(1))
        eod(2) = Integer.TryParse(Mid(LineStr, 21, 10), iNode(2))
        eod(3) = Double.TryParse(Mid(LineStr, 31, 10), x)
        ival = 1
        If LineStr.Length > 41 Then
          ' Columns 41-42 hold a two-digit code that exists only on lines longer than 41
          ' characters. A missing code or one of 98 or more counts the line as corrupt, not as an
          ' element.
          eod(4) = Integer.TryParse(Mid(LineStr, 41, 2), ival)
        Else
          eod(4) = False
        End If
        If eod(4) = True AndAlso ival < 98 Then
          ' A zero third node index leaves the element out without counting it as corrupt.
          If iNode(2) <> 0 Then
            If eod(0) = True AndAlso eod(1) = True AndAlso eod(2) = True Then
              Elems(curElem) = New Elements
              ' IDs are 1-based and follow the order of accepted elements, not line numbers.
              Elems(curElem).ID = curElem + 1
              Elems(curElem).Type = modMeshClasses.Elements.eType.Tri3
              Elems(curElem).VIndices = {iNode(0), iNode(1), iNode(2)}
              curElem += 1
            End If
          End If
        Else
          corrupt += 1
        End If
        itmp += 1
      Else
        ' Coordinates use the invariant culture, so a period is the decimal separator whatever the
        ' system locale.
        eod(0) = Double.TryParse(Mid(LineStr, 1, 10), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, x)
        eod(1) = Double.TryParse(Mid(LineStr, 11, 10), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, y)
        eod(2) = Double.TryParse(Mid(LineStr, 21, 10), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, z)
        ' Only lines exactly 30 characters long, three 10-character fields, become vertices.
        If LineStr.Length = 30 Then
          If eod(0) = True And eod(1) = True And eod(2) = True Then
            Verts(curVert) = New Verts
            With Verts(curVert)
              .IsUsed = True
              .Loc = New Point3Ds(CSng(x), CSng(y), CSng(z))
            End With
            curVert += 1
          End If
        End If
        itmp += 1
      End If
    Loop Until sr.EndOfStream OrElse itmp = Verts.Length + Elems.Length
    sr.Close()
    ' Arrays shrink to the records accepted; when none were, the Preserve to 0 To -1 leaves them
    ' empty.
    ReDim Preserve Elems(0 To curElem - 1)
    ReDim Preserve Verts(0 To curVert - 1)

    VolMesh = New Mesh(Elems, Verts)
    If corrupt > 0 Then
      ' Lines rejected for their type code are reported separately before the overall totals.
      StatusUpdate(corrupt.ToString & " " & LANG.Translate("Edges", " (") & LANG.Translate("No data loaded", ")"), True)
    End If
    StatusUpdate(LANG.Translate("Loaded", " ") & VolMesh.Element.Length.ToString _
                 & " " & LANG.Translate("Elements", ", ") & VolMesh.Vertex.Length.ToString _
                 & " " & LANG.Translate("Nodes"), True)
    Surface2DRepresentation()
  End Sub
#End Region


#Region "LoadGrid"
  ''' <summary>
  ''' Reads one point per line and lets the scan preview dialog build facets from them. It returns
  ''' the new facet count, or -1 when the dialog produced no data or no facets.
  ''' </summary>
  Private Function LoadPointGridData(ByVal FileName As String) As Integer
    Dim sr As IO.StreamReader = New IO.StreamReader(FileName, AppInfo.SysEncoding)
    Dim LineStr As String
    Dim gridlist As New Collections.Generic.List(Of Point3D)
    Try
      Do
        LineStr = sr.ReadLine()
        ' Point3D.Parse uses the invariant culture; a line it cannot read throws, the Finally
        ' closes the reader, and the exception reaches the caller.
        gridlist.Add(Point3D.Parse(LineStr))
      Loop Until sr.EndOfStream
    Finally
      sr.Close()
    End Try

    Dim PointList(0 To gridlist.Count - 1) As Point3D
    gridlist.CopyTo(PointList)
    gridlist = Nothing

    Dim ff As windowScanPreview = New windowScanPreview(PointList)
    ff.ShowDialog()
    If ff.STLData Is Nothing Then
      Return -1
    Else
      ' STL is replaced by a cloned copy of the dialog's facets and then follows the same unit
      ' conversion and body detection path as other STL imports.
      STL = CType(ff.STLData.Clone, STLData())
      Dim newfacets As Integer = STL.Length
      ff = Nothing

      If STL.Length < 1 Then
        StatusUpdate(LANG.Translate("No new facets created"), True)
        Return -1
      End If

      StatusUpdate(LANG.Translate("Loaded", " ") & CStr(STL.Length) & " " & LANG.Translate("Facets"), True)
      ModifyUnits(CFG.STLImportUnit, CFG.WorkUnits, MeshSource.STL)

      Dim CADSurfs As ArrayList = STLtoOBJ(True)
      FindOBJBodies(CADSurfs)
      Return newfacets
    End If
  End Function
#End Region

End Class
