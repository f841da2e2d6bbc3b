' Grades a range of sizes around a reference size, and derives scale factors from two curves. The
' first Grading_Compute walks down and up from the reference in fixed steps and keeps the sizes
' that fall between start and end. It gives each kept size dimensions that move linearly with its
' distance from the reference. The range-object overload only unpacks the range and forwards to
' it. The table overload reuses that walk with zero increments to get the grid of sizes, then sets
' each size to the reference dimensions plus the differences read from a supplied size table.
' Grading_ComputeScaleFactors nudges two scale factors until the scaled curve lengths match the
' targets within tolerance, and every failure returns Nothing or LWH.Unset instead of throwing.
Imports [lib].net

Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry

''' <summary>
''' Only shared functions live here, so calls keep no state between them.
''' </summary>
Public Class lib_Grading
   ''' <summary>
   ''' Compute sizes using provided parameters
   ''' </summary>
   ''' <param name="ivReference">The reference size</param>
   ''' <param name="ivStart">The Start size</param>
   ''' <param name="ivEnd">The End size</param>
   ''' <param name="ivStep">The Step</param>
   ''' <param name="ivDimensions">Dimensions of the reference size</param>
   ''' <param name="ivIncrements">Increments per Length, Width and Height. Unit: millimeter</param>
   ''' <param name="ivToleranceMillimeters"></param>
   ''' <returns>Computed Sizes</returns>
   Public Shared Function Grading_Compute(ivReference As Double, ivStart As Double, ivEnd As Double, ivStep As Double, ivDimensions As LWH, ivIncrements As LWH, ivToleranceMillimeters As Double) As obj_SizeList

      ' Every rejected input leaves the Try and falls through to the final Return Nothing, and so
      ' does any exception, because the Catch is empty.
      Try

         ' A zero step would never move the size past either limit, and a negative one would move
         ' it away from both, so both loops below would never end.
         If ivStep <= 0 Then Exit Try
         If ivDimensions Is Nothing OrElse Not ivDimensions.IsValid Then Exit Try
         If ivIncrements Is Nothing OrElse Not ivIncrements.IsValid Then Exit Try
         ' The tolerance must be positive, because it is also the threshold under which a
         ' dimension counts as absent.
         If ivToleranceMillimeters < Double.Epsilon Then Exit Try

         Dim loSizes As New obj_SizeList(True)
         Dim loSizesNotSorted As New List(Of Double)
         Dim lvLoop As Double

         ' The downward walk starts one step below the reference and runs all the way to zero,
         ' even after it passes ivStart. With reference 40, step 1, start 36 and end 46, it keeps
         ' 39, 38, 37 and 36, visits 35 down to 0 without keeping them, and stops at -1.
         lvLoop = ivReference
         Do
            lvLoop -= ivStep
            If lvLoop < 0 Then Exit Do
            If lvLoop >= ivStart And lvLoop <= ivEnd Then loSizesNotSorted.Add(lvLoop)
         Loop

         lvLoop = ivReference
         Do
            lvLoop += ivStep
            ' The upward walk goes one step past the end before it stops, and the range test drops
            ' that last value. With end 46 and step 1, it keeps 41 to 46, visits 47 without
            ' keeping it, and exits at 48.
            If lvLoop > ivEnd + ivStep Then Exit Do
            If lvLoop >= ivStart And lvLoop <= ivEnd Then loSizesNotSorted.Add(lvLoop)
         Loop

         ' The reference is added here because neither walk includes it, and it is added even when
         ' it lies outside start..end.
         loSizesNotSorted.Add(ivReference)
         ' Sorting ascending makes the result run from the smallest size to the largest.
         loSizesNotSorted.Sort()

         Dim loItem As LWH
         For i = 0 To loSizesNotSorted.Count - 1
            ' Only the appended reference matches exactly, because each walked value moves
            ' strictly away from the reference.
            If loSizesNotSorted(i) = ivReference Then
               loSizes.Add(New obj_SizeItem(False, ivReference, ivDimensions))
            Else

               ' Each axis is graded on its own. An axis at or below tolerance is treated as
               ' absent and stays 0 for every size. Otherwise, with length 250, increment 6.5,
               ' size 42 and reference 40, the length is 250 + 2 × 6.5 = 263.
               loItem = New LWH(True)
               If ivDimensions.Length <= ivToleranceMillimeters Then
                  loItem.Length = 0
               Else
                  loItem.Length = ivDimensions.Length + (loSizesNotSorted(i) - ivReference) * ivIncrements.Length
               End If
               If ivDimensions.Width <= ivToleranceMillimeters Then
                  loItem.Width = 0
               Else
                  loItem.Width = ivDimensions.Width + (loSizesNotSorted(i) - ivReference) * ivIncrements.Width
               End If
               If ivDimensions.Height <= ivToleranceMillimeters Then
                  loItem.Height = 0
               Else
                  loItem.Height = ivDimensions.Height + (loSizesNotSorted(i) - ivReference) * ivIncrements.Height
               End If

               ' A size whose extrapolated dimensions go negative is dropped, so the result can
               ' hold fewer entries than the walk produced.
               If loItem.Length < 0 OrElse loItem.Width < 0 OrElse loItem.Height < 0 Then Continue For

               loSizes.Add(New obj_SizeItem(True, loSizesNotSorted(i), loItem))

            End If
         Next

         Return loSizes

      Catch
      End Try
      Return Nothing
   End Function
   ''' <summary>
   ''' A Nothing range throws on its first property access, and the Catch turns that into a Nothing
   ''' result.
   ''' </summary>
   Public Shared Function Grading_Compute(ivSizeRange As obj_GradingRange, ivDimensions As LWH, ivIncrements As LWH, ivToleranceMillimeters As Double) As obj_SizeList
      Try

         Return Grading_Compute(ivSizeRange.Reference, ivSizeRange.Start, ivSizeRange.End, ivSizeRange.Step, ivDimensions, ivIncrements, ivToleranceMillimeters)

      Catch
      End Try
      Return Nothing
   End Function
   ''' <summary>
   ''' Grades from a measured size table instead of linear increments, keeping the same step grid
   ''' and range filtering.
   ''' </summary>
   Public Shared Function Grading_Compute(ivSizeRange As obj_GradingRange, ivDimensions As LWH, ivSizes As obj_SizeList, ivToleranceMillimeters As Double) As obj_SizeList
      Try

         If ivSizeRange Is Nothing OrElse Not ivSizeRange.IsValid Then Exit Try
         If ivDimensions Is Nothing OrElse Not ivDimensions.IsValid Then Exit Try

         If ivSizes Is Nothing OrElse Not ivSizes.IsValid Then Exit Try

         If ivToleranceMillimeters < Double.Epsilon Then Exit Try

         Dim lvIndexReferenceSize As Integer = ivSizes.IndexOf(ivSizeRange.Reference, 2)
         ' The reference size must appear in the table, because every difference is measured from
         ' its row.
         If lvIndexReferenceSize < 0 Then Exit Try

         ' Zero increments make the walk act only as a size generator; the dimensions it produces
         ' are overwritten below.
         Dim loZeroIncrements As New LWH(True)
         Dim loGeneratedSizes As obj_SizeList = Grading_Compute(ivSizeRange, ivDimensions, loZeroIncrements, ivToleranceMillimeters)

         If loGeneratedSizes Is Nothing Then Exit Try

         Dim loSizes As New obj_SizeList(True)
         For i = 0 To loGeneratedSizes.Count - 1

            ' Generated sizes that have no row in the table are left out of the result.
            Dim lvIndexSize As Integer = ivSizes.IndexOf(loGeneratedSizes.Item(i).Size, 2)
            If lvIndexSize >= 0 Then
               Dim lvDiff As Double
               ' With table lengths 262 at this size and 250 at the reference, and
               ' ivDimensions.Length 255, the length becomes 255 + 12 = 267. This assignment also
               ' overrides the zero the walk gave to axes at or below tolerance.
               lvDiff = ivSizes(lvIndexSize).Dimensions.Length - ivSizes(lvIndexReferenceSize).Dimensions.Length
               loGeneratedSizes(i).Dimensions.Length = ivDimensions.Length + lvDiff
               lvDiff = ivSizes(lvIndexSize).Dimensions.Width - ivSizes(lvIndexReferenceSize).Dimensions.Width
               loGeneratedSizes(i).Dimensions.Width = ivDimensions.Width + lvDiff
               lvDiff = ivSizes(lvIndexSize).Dimensions.Height - ivSizes(lvIndexReferenceSize).Dimensions.Height
               loGeneratedSizes(i).Dimensions.Height = ivDimensions.Height + lvDiff
            Else
               Continue For
            End If

            If loGeneratedSizes(i).Dimensions.Length < 0 OrElse loGeneratedSizes(i).Dimensions.Width < 0 OrElse loGeneratedSizes(i).Dimensions.Height < 0 Then Continue For

            ' The generated item itself, with its dimensions updated, goes into the result.
            loSizes.Add(loGeneratedSizes(i))

         Next

         Return loSizes

      Catch
      End Try
      Return Nothing
   End Function

#Region "Grading.ComputeScaleFactors"
   ''' <summary>
   ''' Finds a scale along the bottom-length curve's axis and one shared scale for the two other
   ''' axes. It applies both scales to both curves at once, so the ball scale also affects the
   ''' measured bottom length whenever that curve is not straight along X.
   ''' </summary>
   Public Shared Function Grading_ComputeScaleFactors(ivRhBottomLength As RhinoObject, ivBottomLength As Double, ivRhBall As RhinoObject, ivBallLength As Double, ivToleranceMillimeters As Double) As LWH
      Try

         If ivRhBottomLength Is Nothing OrElse Not ivRhBottomLength.IsValid Then Exit Try
         If ivRhBall Is Nothing OrElse Not ivRhBall.IsValid Then Exit Try
         If ivToleranceMillimeters < Double.Epsilon Then Exit Try

         Dim loRes As New Point3d(1, 1, 1)
         Dim loBottomLength, loBall As Curve
         Dim loTransform, loScaleTransform As Transform
         Dim loPlane As Plane
         Dim loBBox As BoundingBox
         Dim lvScaleBottomLength, lvScaleBall As Double

         'Verify if object 1 is a Curve
         If ivRhBottomLength.ObjectType <> ObjectType.Curve Then Exit Try
         loBottomLength = lib_Cast.Curve(ivRhBottomLength)

         'Verify if object 2 is a Curve
         If ivRhBall.ObjectType <> ObjectType.Curve Then Exit Try
         loBall = lib_Cast.Curve(ivRhBall)

         'Orientated the loBottomLengthCrv right to the world x-axis
         loBBox = loBottomLength.GetBoundingBox(True)
         ' When the bottom-length curve spans more in Y than in X, both curves are rotated
         ' together about its start point, so that the length runs along world X and the two
         ' curves keep their relative position.
         If loBBox.Max.Y - loBBox.Min.Y > loBBox.Max.X - loBBox.Min.X Then
            'rotate the object to the right orientation
            loTransform = Transform.Rotation(Vector3d.YAxis, Vector3d.XAxis, loBottomLength.PointAtStart)
            loBottomLength.Transform(loTransform)
            loBall.Transform(loTransform)

         ElseIf loBBox.Max.Z - loBBox.Min.Z > loBBox.Max.X - loBBox.Min.X Then
            'unsupported condition
            Exit Try
         Else
            ' Transform.Unset marks that no rotation was made; the final IsValid test reads it to
            ' map the factors back.
            loTransform = Transform.Unset
         End If
         'use world axis
         loPlane = New Plane(loBottomLength.PointAtStart, Vector3d.XAxis, Vector3d.YAxis)

         'Get first best guess
         lvScaleBottomLength = ivBottomLength / loBottomLength.GetLength
         lvScaleBall = ivBallLength / loBall.GetLength

         Dim loScaledBottomLength, loScaledBall As Curve
         Dim lvDeltaBottomLength, lvDeltaBall As Double

         Dim drLoop As Integer = 0
         Do While True

            drLoop += 1

            'A bit slow, but robust
            If drLoop > 100000 Then Exit Try

            ' Each pass scales fresh copies of the unscaled curves, so the factors are absolute
            ' and don't compound from pass to pass.
            loScaledBottomLength = loBottomLength.DuplicateCurve()
            loScaledBall = loBall.DuplicateCurve

            loScaleTransform = Transform.Scale(loPlane, lvScaleBottomLength, lvScaleBall, lvScaleBall)
            loScaledBottomLength.Transform(loScaleTransform)
            loScaledBall.Transform(loScaleTransform)

            lvDeltaBottomLength = ivBottomLength - loScaledBottomLength.GetLength
            ' Each pass moves one factor by tolerance/1000; a tolerance of 0.1 gives steps of
            ' 0.0001. The bottom length is corrected first, and the ball length is only checked
            ' once the bottom length is within tolerance. The loop ends only when both are within
            ' tolerance in the same pass.
            If Math.Abs(lvDeltaBottomLength) > ivToleranceMillimeters AndAlso lvDeltaBottomLength < 0 Then
               lvScaleBottomLength -= ivToleranceMillimeters / 1000
            ElseIf lvDeltaBottomLength > ivToleranceMillimeters Then
               lvScaleBottomLength += ivToleranceMillimeters / 1000
            Else
               lvDeltaBall = ivBallLength - loScaledBall.GetLength
               If Math.Abs(lvDeltaBall) > ivToleranceMillimeters AndAlso lvDeltaBall < 0 Then
                  lvScaleBall -= ivToleranceMillimeters / 1000
               ElseIf lvDeltaBall > ivToleranceMillimeters Then
                  lvScaleBall += ivToleranceMillimeters / 1000
               Else
                  Exit Do
               End If
            End If

         Loop

         ' In the rotated case the bottom length ran along the original Y axis, so its factor goes
         ' to Y, and the ball factor fills X and Z.
         If loTransform.IsValid Then
            'Create scale factors for Length, Width and Height
            loRes.X = lvScaleBall
            loRes.Y = lvScaleBottomLength
            loRes.Z = lvScaleBall
         Else
            'Create scale factors for Length, Width and Height
            loRes.X = lvScaleBottomLength
            loRes.Y = lvScaleBall
            loRes.Z = lvScaleBall
         End If
         Return New LWH(loRes.X, loRes.Y, loRes.Z)

      Catch
      End Try
      Return LWH.Unset
   End Function
#End Region

End Class
