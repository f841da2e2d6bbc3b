''' <summary>
''' lib.rhino.net grading: size computation, scale factors and the saved formats (CSV, XML,
''' *.gsi.xml files), read back through the library's own parsers.
''' </summary>
Public Class GradingTests

    Private Shared Function SizeTable(ParamArray rows As Double()()) As obj_SizeList
        Dim list As New obj_SizeList(True)
        For Each r In rows
            ' Each row is size, length, width, height; a negative size marks the item as disabled,
            ' and Math.Abs keeps the size itself positive, so {-42, ...} gives a disabled size 42.
            list.Add(New obj_SizeItem(r(0) > 0, Math.Abs(r(0)), New LWH(r(1), r(2), r(3))))
        Next
        Return list
    End Function

    <Fact>
    Public Sub Compute_GradesFromIncrementsAndFromASizeTable()
        ' Increments: 270 long at size 42, 6.5 per size; a height within tolerance stays 0.
        Dim graded = lib_Grading.Grading_Compute(42, 38, 44, 1, New LWH(270, 100, 0.05), New LWH(6.5, 2, 1), 0.1)
        ' Start 38, end 44 and step 1 give seven sizes in ascending order, the reference 42 among
        ' them.
        Assert.Equal({38.0, 39, 40, 41, 42, 43, 44}, Enumerable.Range(0, graded.Count).Select(Function(i) graded(i).Size))
        Dim s40 = graded(graded.IndexOf(40.0))
        ' Size 40 is two steps below 42: length 270 - 2 × 6.5 = 257 and width 100 - 2 × 2 = 96,
        ' while the height is expected to be 0.
        Assert.Equal({257.0, 96, 0}, {s40.Dimensions.Length, s40.Dimensions.Width, s40.Dimensions.Height})
        Dim range As New obj_GradingRange(42, 38, 44, 1)
        ' The overload taking an obj_GradingRange must match the one taking the four numbers,
        ' within 0.001.
        Assert.True(lib_Grading.Grading_Compute(range, New LWH(270, 100, 0.05), New LWH(6.5, 2, 1), 0.1).IsEqual(graded, 0.001))
        ' Size table: only its sizes come out, each moved by its difference to the table's size 42.
        Dim table = SizeTable({40, 255, 90, 50}, {42, 260, 92, 51}, {43, 266.5, 93, 51.5})
        Dim fromTable = lib_Grading.Grading_Compute(range, New LWH(270, 100, 60), table, 0.1)
        Assert.Equal({40.0, 42, 43}, Enumerable.Range(0, fromTable.Count).Select(Function(i) fromTable(i).Size))
        Dim s43 = fromTable(2).Dimensions
        ' Size 43 differs from the table's 42 by 266.5 - 260 = 6.5, 93 - 92 = 1 and 51.5 - 51 =
        ' 0.5, added to the base 270, 100, 60.
        Assert.Equal({276.5, 101, 60.5}, {s43.Length, s43.Width, s43.Height})
        ' Reference 45 is not in the table, so there is no row to measure differences from and
        ' Nothing is expected.
        Assert.Null(lib_Grading.Grading_Compute(New obj_GradingRange(45, 38, 44, 1), New LWH(270, 100, 60), table, 0.1))
        ' A negative step is refused, as IsValid refuses it, instead of walking away from both ends.
        Dim job = Threading.Tasks.Task.Run(Function() lib_Grading.Grading_Compute(New obj_GradingRange(42, 38, 44, -1), New LWH(270, 100, 60), New LWH(6.5, 2, 1), 0.1))
        Assert.True(job.Wait(5000), "a negative step ends")
        Assert.Null(job.Result)
    End Sub

    <Fact>
    Public Sub ComputeScaleFactors_FitsBottomLengthAndBallInEitherOrientation()
        ' Gives RhinoDoc.ActiveDoc a fresh document, so the lines added below land in it.
        Rhino.Runtime.HostUtils.SetActiveDoc(New RhinoDoc())
        Dim objs = RhinoDoc.ActiveDoc.Objects
        ' Adds a line from the origin to v and returns the document object, which is what the
        ' scale-factor method takes.
        Dim add = Function(v As Vector3d) objs.FindId(objs.AddLine(New Line(Point3d.Origin, v)))
        ' Length of v after each axis is multiplied by its factor, used to check the fitted
        ' lengths.
        Dim scaled = Function(f As LWH, v As Vector3d) New Vector3d(v.X * f.Length, v.Y * f.Width, v.Z * f.Height).Length
        ' Bottom length 100 to 110 and ball 50 to 60, first along X, then turned a quarter along Y.
        For Each bottom In {New Vector3d(100, 0, 0), New Vector3d(0, 100, 0)}
            ' The ball (30, 40) is 50 long; (-40, 30) is the same vector turned a quarter, so both
            ' orientations fit 50 to 60.
            Dim ball = If(bottom.X > 0, New Vector3d(30, 40, 0), New Vector3d(-40, 30, 0))
            Dim f = lib_Grading.Grading_ComputeScaleFactors(add(bottom), 110, add(ball), 60, 0.1)
            ' The bottom runs along one axis only, so its factor is exactly 110 / 100 = 1.1 on
            ' that axis.
            Assert.Equal(1.1, If(bottom.X > 0, f.Length, f.Width), 3)
            Assert.InRange(scaled(f, bottom), 109.9, 110.1)
            ' With 1.1 on the bottom's axis, the ball reaches 60 only if the other factor is about
            ' 1.253, since 33² + (40 × 1.253)² ≈ 60².
            Assert.InRange(scaled(f, ball), 59.9, 60.1)
            ' Height is expected to take the same factor as the axis across the bottom.
            Assert.Equal(If(bottom.X > 0, f.Width, f.Length), f.Height)
        Next
        ' A bottom length along Z lies on neither axis and is expected to give an invalid result.
        Assert.False(lib_Grading.Grading_ComputeScaleFactors(add(New Vector3d(0, 0, 100)), 110, add(New Vector3d(30, 40, 0)), 60, 0.1).IsValid)
    End Sub

    <Fact>
    Public Sub GradingIO_WritesAndReadsCsvAndXml()
        Dim io As New obj_GradingIO(obj_GradingIO.eGradingType.LengthBall, New LWH(270, 95.5, 60), New obj_GradingRange(42, 38, 46, 0.5),
                                    New LWH(6.67, 2, 1), SizeTable({40, 257, 91.5, 58}, {-42, 270, 95.5, 60}))
        Dim back As obj_GradingIO = Nothing
        Dim csv = io.ToCSV(3, ";")
        ' The CSV text is the assertion message, so a failed parse shows what was written.
        Assert.True(obj_GradingIO.ParseCSV(csv, back), csv)
        Assert.True(io.IsEqual(back, 0.0001))
        ' The size table's second row was given as -42, so it must come back disabled.
        Assert.False(back.SizeList(1).Enabled)
        Assert.Equal(obj_GradingIO.eGradingType.LengthBall, back.GradingType)
        ' The default separator "," reads back too (its Version row used to be written with ";").
        Assert.True(obj_GradingIO.ParseCSV(io.ToCSV(3), back), io.ToCSV(3))
        Assert.True(io.IsEqual(back, 0.0001))
        Dim xml = io.ToXML(3)
        Assert.True(obj_GradingIO.ParseXML(xml, back), xml)
        Assert.True(io.IsEqual(back, 0.0001))
        Assert.False(back.SizeList(1).Enabled)
        ' Rewriting element text that starts with "5." to "4." must make the parse fail rather
        ' than read the altered data.
        Assert.False(obj_GradingIO.ParseXML(xml.Replace(">5.", ">4."), back))
    End Sub

    <Fact>
    Public Sub GradingSystems_LoadFromGsiFilesInADirectory()
        ' A new GUID in "N" format makes a fresh directory name for each run.
        Dim dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath, "lsgsi_" & Guid.NewGuid.ToString("N")))
        Try
            Dim eu As New obj_GradingSystemItem() With {.Name = "EU", .Group = "Paris", .Minimum = 35, .Maximum = 48, .Increments = New LWH(6.67, 2.1, 1)}
            Dim uk As New obj_GradingSystemItem() With {.Type = obj_GradingSystemItem.eType.Variable, .Name = "UK", .Group = "Inch",
                .Units = UnitSystem.Inches, .Minimum = 3, .Maximum = 12, .Sizes = SizeTable({4, 250, 90, 50}, {5, 258.5, 93, 52})}
            File.WriteAllText(Path.Combine(dir.FullName, "eu" & obj_GradingSystemItem.FileExtension), eu.ToXML(3))
            File.WriteAllText(Path.Combine(dir.FullName, "uk" & obj_GradingSystemItem.FileExtension), uk.ToXML(3))
            ' The copy is the same XML as eu, so it carries eu's Id.
            File.WriteAllText(Path.Combine(dir.FullName, "copy" & obj_GradingSystemItem.FileExtension), eu.ToXML(3))
            ' Removing the Name element makes this file one the directory parse is expected to
            ' skip.
            File.WriteAllText(Path.Combine(dir.FullName, "broken" & obj_GradingSystemItem.FileExtension), uk.ToXML(3).Replace("<Name>UK</Name>", ""))
            ' A new Id keeps it from being a duplicate, so only its ".xml" extension keeps it out
            ' of the list.
            File.WriteAllText(Path.Combine(dir.FullName, "other.xml"), eu.ToXML(3).Replace(eu.Id.ToString, Guid.NewGuid.ToString))
            Dim list = obj_GradingSystemList.ParseDirectory(dir, True, Nothing)
            ' The copy shares EU's Id and only one of the two is kept; the broken file and other.xml are left out.
            Assert.Equal(2, list.Count)
            Dim euBack = list(list.IndexOf(eu.Id))
            Assert.True(euBack.IsEqual(eu))
            Assert.Equal(2.1, euBack.Increments.Width)
            ' Each loaded item records the file it came from.
            Assert.Equal(dir.FullName, euBack.FilePath.DirectoryName)
            ' This lookup uses the string "uk" rather than an Id.
            Dim ukBack = list(list.IndexOf("uk"))
            Assert.True(ukBack.IsEqual(uk))
            Assert.Equal(UnitSystem.Inches, ukBack.Units)
            Dim listBack As obj_GradingSystemList = Nothing
            ' The whole list, once loaded, must survive its own XML round trip.
            Assert.True(obj_GradingSystemList.ParseXML(list.ToXML(3), listBack))
            Assert.True(listBack.IsEqual(list, 0.0001))
        Finally
            ' Deleting recursively in Finally removes the temporary files even when an assertion
            ' fails.
            dir.Delete(True)
        End Try
    End Sub

    <Fact>
    Public Sub XmlRoundTrips_KeepEveryFieldAndReadOnlyVersion5()
        ' Each starts as Nothing and is filled by its ParseXML call.
        Dim lwh As LWH = Nothing, xyz As XYZ = Nothing, range As obj_GradingRange = Nothing, scale As obj_GroupScaleInfo = Nothing
        Dim lwhXml = New LWH(270.5, 95.25, 60.125).ToXML(3)
        Assert.True(LWH.ParseXML(lwhXml, lwh))
        Assert.Equal({270.5, 95.25, 60.125}, {lwh.Length, lwh.Width, lwh.Height})
        ' The same "5." to "4." rewrite must also be refused for an LWH.
        Assert.False(LWH.ParseXML(lwhXml.Replace(">5.", ">6."), lwh))
        Assert.True(XYZ.ParseXML(New XYZ(3, 4, 12).ToXML(3), xyz))
        ' 3² + 4² + 12² = 169, so a correct round trip puts the point 13 from the origin.
        Assert.Equal(13.0, xyz.DistanceTo(Point3d.Origin))
        Assert.True(obj_GradingRange.ParseXML(New obj_GradingRange(41.5, 36, 47, 0.5).ToXML(3), range))
        Assert.Equal({41.5, 36, 47, 0.5}, {range.Reference, range.Start, range.End, range.Step})
        Assert.True(obj_GroupScaleInfo.ParseXML(New obj_GroupScaleInfo(obj_GroupScaleInfo.eScaleType.Average, 1.25).ToXML(3), scale))
        Assert.Equal(obj_GroupScaleInfo.eScaleType.Average, scale.ScaleType)
        Assert.Equal(1.25, scale.CustomScale)
    End Sub

    <Fact>
    Public Sub XmlRoundTrips_ListsKeepTheirItems()
        Dim sizes = SizeTable({40, 257, 91.5, 58}, {-41, 263.5, 93.5, 59})
        ' Factors are set on the disabled item to check that both survive together.
        sizes(1).Factors = New LWH(1.02, 1.01, 1)
        Dim sizesBack As obj_SizeList = Nothing
        Assert.True(obj_SizeList.ParseXML(sizes.ToXML(3), sizesBack))
        Assert.True(sizesBack.IsEqual(sizes, 0.0001))
        Assert.False(sizesBack(1).Enabled)
        ' The Id is compared as well, so parsing must not assign a new one.
        Assert.Equal(sizes(1).Id, sizesBack(1).Id)
        Assert.Equal(1.02, sizesBack(1).Factors.Length)

        Dim groups As New obj_GradingGroupList()
        Dim ids As New List(Of Guid) From {Guid.NewGuid, Guid.NewGuid}
        groups.Add(New obj_GradingGroupItem() With {.Name = "Left last", .Origin = New Point3d(10, -20, 30.5), .Objects = ids,
                                                      .ScaleInfo = New obj_GroupScaleInfo(obj_GroupScaleInfo.eScaleType.Custom, 0.9)})
        Dim groupsBack As obj_GradingGroupList = Nothing
        Assert.True(obj_GradingGroupList.ParseXML(groups.ToXML(3), groupsBack))
        Assert.True(groupsBack.IsEqual(groups, 0.0001))
        Assert.Equal(groups(0).Id, groupsBack(0).Id)
        Assert.Equal(30.5, groupsBack(0).Origin.Z)
        ' The pair {0, 1} matches group 0 and the second id in its Objects list.
        Assert.Equal({0, 1}, groupsBack.IndexOfObject(ids(1)))
        Assert.Equal(0.9, groupsBack(0).ScaleInfo.CustomScale)
    End Sub

End Class
