Imports femap

Module Module1

    ''' <summary>
    ''' Attaches to a FEMAP session that is already running; GetObject does not start one.
    ''' </summary>
    Public Sub Main()
        Dim App As model = GetObject(, "femap.model")

        Dim fileName As String = ""
        App.feFileGetName("Select a matching .F06 file", "Nastran .f06 file", "*.f06", True, fileName)

        ' An empty name is taken as the user cancelling the file dialog.
        If fileName.Equals("") Then
            Return ' nothing to do
        End If

        parse(fileName, App)

    End Sub

    ''' <summary>
    ''' Reads the .f06 line by line as a state machine: a banner of '*' lines, then the solver name,
    ''' then the tolerance header, then element rows. Returns -1 if the file is missing or an
    ''' element ID is not in the model, otherwise 1, even when no elements were found.
    ''' </summary>
    Function parse(fileName As String, App As femap.model) As Integer
        If Not My.Computer.FileSystem.FileExists(fileName) Then
            App.feAppMessageBox(0, "That .f06 file does not exist")
            Return -1
        End If

        Dim badElems As femap.Set = App.feSet
        ' Holds every element in the open model, so each ID from the file can be checked against
        ' it.
        Dim femElems As femap.Set = App.feSet
        femElems.AddAll(zDataType.FT_ELEM)

        Dim parsingElementData As Boolean = False
        Dim foundElemSection As Boolean = False
        Dim foundSolver As Boolean = False
        Dim numBadElems As Integer = 0
        Dim solverType As String = ""
        '### 'MSC  N a s t r a n'
        '### '1                                                                          *** USER INFORMATION WARNING NUMBER(S) ~ 9050 (  2 WARNING MESSAGES PRINTED) ***'
        Using reader As IO.StreamReader = My.Computer.FileSystem.OpenTextFileReader(fileName)
            Dim line As String = reader.ReadLine()
            Dim parts() As String
            While Not (line Is Nothing)

                ' Splitting on spaces and dropping empty entries makes columns into token indices,
                ' whatever the padding.
                parts = line.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)

                ' Look for potential bad element header line
                If parts.Length > 0 AndAlso parts(0).Equals("***") Then
                    ' The line after "***" replaces the current one, so the rest of this pass
                    ' works on that line.
                    line = reader.ReadLine()
                    parts = line.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
                    If parts.Length > 0 AndAlso Not parts(0).Equals("ELEMENT") Then
                        ' Not an element line, stop reading element data
                        parsingElementData = False
                    End If
                End If

                ' Element rows and tolerance headers are only looked for once the solver banner
                ' has been seen.
                If foundSolver Then
                    If parts.Length > 0 AndAlso parts(0).Equals("1") Then
                        ' A page break ends the element data
                        parsingElementData = False
                    End If

                    If parsingElementData Then
                        Dim elemId As Integer = 0
                        Try
                            ' The element ID is the second token of an NX row ("CBAR 1003 ...") and
                            ' the fourth of an MSC row ("* 934 QUAD4 3233 ...").
                            elemId = Int(parts(If(solverType = "MSC", 3, 1)))
                        Catch ex As Exception
                        End Try
                        ' Found a valid element
                        If femElems.IsAdded(elemId) = zReturnCode.FE_OK Then
                            badElems.Add(elemId)
                            numBadElems = badElems.Count
                        ElseIf elemId <> 0 Then ' a row with no element ID, such as a blank line, is skipped
                            App.feAppMessageBox(
                                0,
                                "An element from the .f06 wasn't in the FEM" & ControlChars.NewLine & _
                                "Make sure to load matching .f06 and FEM files")
                            Return -1
                        End If
                    End If

                    If Not parsingElementData AndAlso solverType = "NX" Then
                        ' NX layout is a "TOLERANCE LIMITS" line, with the "ELEMENT TYPE ID" row
                        ' either directly after it or one line later.
                        If parts.Length > 1 AndAlso parts(0).Equals("TOLERANCE") AndAlso parts(1).Equals("LIMITS") Then

                            '### '                       TOLERANCE LIMITS        MIN       MAX       | MIN       MAX       | MIN       MAX       | MIN       MAX       | MIN       MAX       | MIN       MAX       |'
                            '### '                        ELEMENT           MATERIAL  PROPERTY CODE   | BENDING CODE    FBA       FBI       FTS       FCS       FRS       FQS       FTP       FTE       F02       F12'
                            '### '                       TYPE      ID         ZONE       ZONE  NORMAL    BOTT TOP  NORMAL    BOTT TOP  MARGIN    MARGIN    MARGIN    MARGIN    MARGIN    MARGIN    MARGIN    MARGIN    MARGIN    MARGIN'
                            '### '                       CBAR        1003                              -0.1735   0.538    -0.163    0.163      0.609     0.609      Inf       Inf       Inf       Inf       Inf.D0    1.62-147   -Inf        Inf      -Inf.D+0   Inf.D0'
                            line = reader.ReadLine()
                            parts = line.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
                            If parts.Length > 2 AndAlso parts(0).Equals("ELEMENT") AndAlso parts(1).Equals("TYPE") AndAlso parts(2).Equals("ID") Then
                                parsingElementData = True
                            Else
                                line = reader.ReadLine()
                                parts = line.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
                                If parts.Length > 2 AndAlso parts(0).Equals("ELEMENT") AndAlso parts(1).Equals("TYPE") AndAlso parts(2).Equals("ID") Then
                                    parsingElementData = True
                                End If
                            End If
                        End If
                    ElseIf Not parsingElementData AndAlso solverType = "MSC" Then

                        '### '                                  ELEMENT         ELEMENT               RATIO               LIMITS   DISTANCE TO   MINIMUM       EQUIV'
                        '### '                MATERIAL             TYPE             ID               VON MISES            PLAS/CR/TO    LIMITS/PPT    OF YOR-PPT    STRAIN'
                        '### '              PROP. ZONE                                         FIBER         SIGMA-X         SIGMA-Y         TAU-XY         SIGMA-I         SIGMA-J        ANGLE          NX/FTU         NY/FCU         NXY/FSU             RF           PEEQ         NA/FTU         NB/FCU          NAB/FSU            EPS-T          EPS-C          EPS-S          EPS-I          EPS-J'
                        '### '                MATERIAL             TYPE             ID           ELEMENT IN-PLANE YIELD STRESSES        SHEAR YIELD     T/EMARGIN     (VON MISES)     (VON MISES)             COMBO        IN-PLANE       IN-PLANE           SHEAR         SAFETY       PLAST.STR         IN-PLANE       IN-PLANE            T            C              T'
                        '### '                PROP. ZONE                                         FIBER      TENSION         COMPR           STRESS        STRESSES        STRESSES       AXIS (DEG)        STRAIN         STRAIN         STRAIN       FACTOR                        STRAIN         STRAIN         STRAIN
                        '### '               *  934      QUAD4          3233       CTRIA3         ABNORMAL          LAMINATE CONTAINS ERRORS
                        '### '               *  937      HEX8           3554  SOLID-FAILURE         ABNORMAL          MAT1 FAILURE THEORY IS ILLEGAL ****'
                        If parts.Length > 1 AndAlso parts(0).Equals("TEST") AndAlso parts(1).Equals("THRESHOLD") Then
                            ' MSC layout is a "TEST THRESHOLD" line, then "ELEMENT ELEMENT", then
                            ' "TYPE ID". One extra line may come before "ELEMENT ELEMENT".
                            line = reader.ReadLine()
                            parts = line.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
                            If parts.Length > 1 AndAlso parts(0).Equals("ELEMENT") AndAlso parts(1).Equals("ELEMENT") Then
                                line = reader.ReadLine()
                                parts = line.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
                                If parts.Length > 1 AndAlso parts(0).Equals("TYPE") AndAlso parts(1).Equals("ID") Then
                                    parsingElementData = True
                                End If
                            Else
                                line = reader.ReadLine()
                                parts = line.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
                                If parts.Length > 1 AndAlso parts(0).Equals("ELEMENT") AndAlso parts(1).Equals("ELEMENT") Then
                                    line = reader.ReadLine()
                                    parts = line.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
                                    If parts.Length > 1 AndAlso parts(0).Equals("TYPE") AndAlso parts(1).Equals("ID") Then
                                        parsingElementData = True
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

                ' Look for the solver so we know which version of the output to expect
                If Not foundSolver AndAlso foundElemSection Then
                    ' The banner letters are spaced out, so the tokens are joined with dots to
                    ' compare the whole line at once.
                    Dim str As String = String.Join(".", parts)
                    '### str is *.*.M.S.C.N.a.s.t.r.a.n.*.*
                    If str.Equals("*.*.M.S.C.N.a.s.t.r.a.n.*.*") Then
                        foundSolver = True
                        solverType = "MSC"
                    ElseIf str.Equals("*.*.N.X.N.a.s.t.r.a.n.*.*") Then
                        foundSolver = True
                        solverType = "NX"
                    End If
                End If

                ' A line made only of "*" tokens, followed by another such line, marks the banner.
                ' An empty line has no tokens and so passes the first test.
                If Not foundSolver AndAlso Not foundElemSection Then
                    foundElemSection = True
                    For Each part In parts
                        If foundElemSection AndAlso Not part.Equals("*") Then
                            foundElemSection = False
                        End If
                    Next
                    If foundElemSection Then
                        line = reader.ReadLine()
                        parts = If(line, "").Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
                        For Each part In parts
                            If foundElemSection AndAlso Not part.Equals("*") Then
                                foundElemSection = False
                            End If
                        Next
                    End If
                End If

                ' The next line is read before the title test below, so the test still sees the
                ' tokens of the line just handled.
                line = reader.ReadLine()

                '### 'E.L.E.M.E.N.T.G.E.O.M.E.T.R.Y.T.E.S.T.R.E.S.U.L.T.S.S.U.M.M.A.R.Y '
                If String.Join(".", parts).Equals("E.L.E.M.E.N.T.G.E.O.M.E.T.R.Y.T.E.S.T.R.E.S.U.L.T.S.S.U.M.M.A.R.Y") Then
                    ' Setting line to Nothing ends the loop once the geometry summary title has
                    ' been reached.
                    line = Nothing
                End If
            End While

        End Using

        ' A group is created only when at least one element matched.
        If badElems.Count > 0 Then
            ' New Group sounds like a good place to throw them
            Dim group As femap.Group = App.feGroup
            group.SetAdd(zDataType.FT_ELEM, badElems.ID)
            group.title = "Bad Elements from .F06"
            ' The ID must be set before Put, since Put stores the group under that ID.
            group.ID = group.NextEmptyID()
            group.Put(group.ID)

            ' Redraws so that the new group shows in the views.
            App.feViewRegenerate(0)
            App.feAppMessageBox(
                0,
                "There were " & Str(numBadElems).Trim & " elements added to a new group")
        Else
            App.feAppMessageBox(
                0,
                "There were no elements found in that .f06" & ControlChars.NewLine & _
                "that exceeded the solver tolerances")
        End If

        Return 1
    End Function

End Module
