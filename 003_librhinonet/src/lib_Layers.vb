' Layer helpers for the active document. Upward walks follow ParentLayerId to the root, and
' downward walks follow GetChildren. IndexOf resolves a full path and creates any missing levels.
' The visibility and lock queries climb to the root, while ForceVisibility, Unlock, Nuke and
' GetObjects recurse into sublayers and, on request, the objects on each layer. Every member
' catches all exceptions and falls back to a fixed result: -1, False, True, Nothing, or a plain
' return.
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.UI

Public NotInheritable Class lib_Layers

    ''' <summary>
    ''' Returns the index of the layer at a full path, adding each missing level under the level
    ''' above with the default layer color. For "A::B" with neither present, pass 0 adds A, pass 1
    ''' looks up "A::B", adds B under A and returns B's index. Blank input or any failure gives -1.
    ''' </summary>
    Public Shared Function IndexOf(ivLayerPath As String) As Integer

        Try
            If String.IsNullOrWhiteSpace(ivLayerPath) Then Exit Try
            ivLayerPath = ivLayerPath.Trim

            Dim splitted = ivLayerPath.Split(ModelComponent.NamePathSeparator, StringSplitOptions.None)
            If splitted Is Nothing OrElse splitted.Length = 0 Then Exit Try

            Dim parent As Layer = Nothing
            Dim layerIndex As Integer = -1

            For i As Integer = 0 To splitted.Length - 1
                Dim sub_partial As String = Nothing
                ' Builds the path of levels 0 to i, skipping segments that are not valid names. If
                ' none are valid, the string stays Nothing, the Substring throws and -1 is
                ' returned.
                For j As Integer = 0 To i
                    If ModelComponent.IsValidComponentName(splitted(j)) Then sub_partial &= splitted(j) + ModelComponent.NamePathSeparator
                Next
                ' Drops the separator appended after the last segment; the length of two matches
                ' "::".
                sub_partial = sub_partial.Substring(0, sub_partial.Length - 2)

                layerIndex = RhinoDoc.ActiveDoc.Layers.FindByFullPath(sub_partial, -1)
                ' Only the last segment is used as the name because the parent link supplies the
                ' rest of the path. Found or new, the layer becomes the parent for the next level.
                If layerIndex < 0 Then
                    Dim lay As New Layer
                    If parent IsNot Nothing Then lay.ParentLayerId = parent.Id
                    lay.Name = splitted(i)
                    lay.Color = ApplicationSettings.AppearanceSettings.DefaultLayerColor
                    layerIndex = RhinoDoc.ActiveDoc.Layers.Add(lay)
                    parent = RhinoDoc.ActiveDoc.Layers.FindIndex(layerIndex)
                Else
                    parent = RhinoDoc.ActiveDoc.Layers.FindIndex(layerIndex)
                End If
            Next

            Return layerIndex

        Catch ex As Exception
        End Try

        Return -1
    End Function


    ''' <summary>
    ''' True only if the layer and every ancestor up to the root are visible. A missing layer, a
    ''' hidden link or a bad index gives False.
    ''' </summary>
    Public Shared Function IsVisible(ivLayerIndex As Integer) As Boolean

        Try

            Dim basestart As Layer = RhinoDoc.ActiveDoc.Layers(ivLayerIndex)
            If basestart Is Nothing Then Exit Try
            If basestart.IsVisible = False Then Exit Try

            Do
                Dim parent = RhinoDoc.ActiveDoc.Layers.FindId(basestart.ParentLayerId)
                If parent Is Nothing Then Return True

                basestart = RhinoDoc.ActiveDoc.Layers(parent.Index)
                If basestart.IsVisible Then Continue Do
                Exit Do
            Loop

        Catch ex As Exception
        End Try

        Return False
    End Function


    ''' <summary>
    ''' Shows the layer and then each hidden ancestor, since a sublayer under a hidden parent stays
    ''' hidden. optChildren repeats the call on every sublayer with both options, and optObjects
    ''' shows each object on the layer.
    ''' </summary>
    Public Shared Sub ForceVisibility(ivLayerIndex As Integer, Optional optChildren As Boolean = False, Optional optObjects As Boolean = False)
        Try

            Dim basestart As Layer = RhinoDoc.ActiveDoc.Layers(ivLayerIndex)
            If basestart Is Nothing Then Exit Try
            If basestart.IsVisible = False Then basestart.IsVisible = True

            If optChildren = True Then

                Dim children = basestart.GetChildren
                If children IsNot Nothing AndAlso children.Length > 0 Then
                    For i As Integer = 0 To children.Length - 1
                        Call ForceVisibility(children(i).Index, optChildren, optObjects)
                    Next
                End If

            End If

            If optObjects = True Then

                Dim objects = RhinoDoc.ActiveDoc.Objects.FindByLayer(basestart)
                If objects IsNot Nothing AndAlso objects.Length > 0 Then
                    For r As Integer = 0 To objects.Length - 1
                        ' The True argument makes Show ignore the layer's own state.
                        RhinoDoc.ActiveDoc.Objects.Show(objects(r), True)
                    Next
                End If

            End If

            Do
                Dim parent = RhinoDoc.ActiveDoc.Layers.FindId(basestart.ParentLayerId)
                If parent Is Nothing Then Exit Do

                basestart = RhinoDoc.ActiveDoc.Layers(parent.Index)
                If basestart.IsVisible = False Then basestart.IsVisible = True

            Loop

        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Uses the same upward walk as IsVisible, but returns True as soon as the layer or any
    ''' ancestor is locked.
    ''' </summary>
    Public Shared Function IsLocked(ivLayerIndex As Integer) As Boolean
        Try

            Dim basestart As Layer = RhinoDoc.ActiveDoc.Layers(ivLayerIndex)
            If basestart Is Nothing Then Exit Try
            If basestart.IsLocked Then Return True

            Do
                Dim parent = RhinoDoc.ActiveDoc.Layers.FindId(basestart.ParentLayerId)
                If parent Is Nothing Then Return False

                basestart = RhinoDoc.ActiveDoc.Layers(parent.Index)
                If basestart.IsLocked Then Return True
                Continue Do
            Loop

        Catch ex As Exception
        End Try

        Return False
    End Function


    ''' <summary>
    ''' Clears the lock on the ancestor chain before the layer itself. The chain is reached through
    ''' a recursive call with default options, so siblings and their objects are left alone. Every
    ''' path returns True, even for a missing layer or an exception.
    ''' </summary>
    Public Shared Function Unlock(ivLayerIndex As Integer, Optional optChildren As Boolean = False, Optional optObjects As Boolean = False) As Boolean
        Try

            Dim basestart As Layer = RhinoDoc.ActiveDoc.Layers(ivLayerIndex)
            If basestart Is Nothing Then Exit Try

            If optChildren = True Then

                Dim children = basestart.GetChildren
                If children IsNot Nothing AndAlso children.Length > 0 Then
                    For i As Integer = 0 To children.Length - 1
                        Call Unlock(children(i).Index, optChildren, optObjects)
                    Next
                End If

            End If

            If optObjects = True Then

                Dim objects = RhinoDoc.ActiveDoc.Objects.FindByLayer(basestart)
                If objects IsNot Nothing AndAlso objects.Length > 0 Then
                    For r As Integer = 0 To objects.Length - 1
                        RhinoDoc.ActiveDoc.Objects.Unlock(objects(r), True)
                    Next
                End If

            End If

            Dim parent = RhinoDoc.ActiveDoc.Layers.FindId(basestart.ParentLayerId)
            If parent IsNot Nothing Then Call Unlock(parent.Index)
            If basestart.IsLocked = True Then basestart.IsLocked = False

        Catch ex As Exception
        End Try

        Return True
    End Function


    ''' <summary>
    ''' Deletes depth first: each sublayer subtree, then the objects on the layer, then the layer. A
    ''' missing layer counts as gone and returns True. The first refused delete or any exception
    ''' returns False, and whatever was already removed stays removed.
    ''' </summary>
    Public Shared Function Nuke(ivLayerIndex As Integer) As Boolean
        Try

            Dim lay As Layer = RhinoDoc.ActiveDoc.Layers(ivLayerIndex)
            If lay Is Nothing Then Return True

            Dim children = lay.GetChildren
            If children IsNot Nothing AndAlso children.Length > 0 Then
                For i As Integer = 0 To children.Length - 1
                    If Nuke(children(i).Index) = False Then Return False
                Next
            End If

            Dim objects = RhinoDoc.ActiveDoc.Objects.FindByLayer(lay)
            If objects IsNot Nothing AndAlso objects.Length > 0 Then
                For r As Integer = 0 To objects.Length - 1
                    ' Each object is unlocked before it is deleted; the True passed to Delete asks
                    ' for a quiet delete.
                    RhinoDoc.ActiveDoc.Objects.Unlock(objects(r), True)
                    If RhinoDoc.ActiveDoc.Objects.Delete(objects(r), True) = False Then Return False
                Next
            End If

            If RhinoDoc.ActiveDoc.Layers.Delete(lay, True) = False Then Return False
            Return True

        Catch ex As Exception
        End Try

        Return False
    End Function


    ''' <summary>
    ''' Collects the objects on one layer, and with optChildren on all its descendants, placing
    ''' descendants' objects first. Returns an empty list if nothing is found and Nothing on an
    ''' exception.
    ''' </summary>
    Public Shared Function GetObjects(ivLayerIndex As Integer, Optional optChildren As Boolean = False) As List(Of RhinoObject)
        Try

            Dim r As New List(Of RhinoObject)

            Dim lay As Layer = RhinoDoc.ActiveDoc.Layers(ivLayerIndex)

            If optChildren = True Then
                Dim children = lay.GetChildren
                If children IsNot Nothing AndAlso children.Length > 0 Then
                    For i As Integer = 0 To children.Length - 1
                        ' A subtree that returns Nothing is skipped, so the rest are still
                        ' collected.
                        Dim objs = GetObjects(children(i).Index, optChildren)
                        If objs IsNot Nothing AndAlso objs.Count > 0 Then r.AddRange(objs)
                    Next
                End If
            End If

            Dim objects = RhinoDoc.ActiveDoc.Objects.FindByLayer(lay)
            If objects IsNot Nothing AndAlso objects.Length > 0 Then
                r.AddRange(objects.ToList)
            End If

            Return r
        Catch ex As Exception
        End Try

        Return Nothing
    End Function


    ''' <summary>
    ''' Looks among ivParentLayer's children for a name that matches after lowercasing both sides,
    ''' and recurses into deeper levels when optSubLayers is set. Gives Nothing for a blank name, a
    ''' Nothing parent, no children or no match.
    ''' </summary>
    Public Shared Function FindName(ivLayerName As String, ivParentLayer As Layer, Optional optSubLayers As Boolean = True) As Layer
        Try

            If String.IsNullOrWhiteSpace(ivLayerName) Then Exit Try
            If ivParentLayer Is Nothing Then Exit Try

            Dim collection = ivParentLayer.GetChildren
            If collection Is Nothing Then Exit Try

            For Each item In collection
                If item.Name.ToLower = ivLayerName.ToLower Then Return item

                If optSubLayers = True AndAlso collection IsNot Nothing Then
                    For Each subitem In collection
                        Dim fn = FindName(ivLayerName, subitem, optSubLayers)
                        If fn IsNot Nothing Then Return fn
                    Next
                End If

            Next
        Catch ex As Exception
        End Try

        Return Nothing
    End Function

End Class
