' Stands in for: the update server yak.rhino3d.com, "GET /versions/<package>" as built by
' obj_AppUpdates (name with spaces as "-", lower case). The answer is a JSON array of objects with
' at least "version", newest first (obj_AppUpdates reads item(0)("version") as the latest and the
' first item with the installed major as the service release). It is computed from the package
' files under the root folder (any depth): "<package>-<version>[-<distribution>].yak", e.g.
' "lasts-studio-5.1.0-rh7_0-any.yak". No file for the package: 404, as yak answers.
Imports System.Text.RegularExpressions

Public Class UpdateServer

    Private ReadOnly _Root As String

    Public Sub New(root As String)
        _Root = root
    End Sub

    Public Function VersionsJson(package As String) As String
        package = package.ToLowerInvariant()
        If package = "" OrElse package.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then Return Nothing
        Dim pattern As New Regex("^" & Regex.Escape(package) & "-(\d+(?:\.\d+){1,3})(?:-[^/]*)?\.yak$", RegexOptions.IgnoreCase)
        ' version -> (newest file time, distributions)
        Dim found As New Dictionary(Of Version, Tuple(Of Date, List(Of String)))
        For Each file As String In Directory.EnumerateFiles(_Root, "*.yak", SearchOption.AllDirectories)
            Dim name As String = Path.GetFileName(file)
            Dim m As Match = pattern.Match(name)
            If Not m.Success Then Continue For
            Dim v As Version = Nothing
            If Not Version.TryParse(m.Groups(1).Value, v) Then Continue For
            Dim time As Date = IO.File.GetLastWriteTimeUtc(file)
            Dim dist As String = name.Substring(package.Length + 1 + m.Groups(1).Value.Length).TrimStart("-"c)
            dist = dist.Substring(0, dist.Length - ".yak".Length)
            If found.ContainsKey(v) Then
                Dim old = found(v)
                If dist <> "" Then old.Item2.Add(dist)
                If time > old.Item1 Then found(v) = Tuple.Create(time, old.Item2)
            Else
                found(v) = Tuple.Create(time, New List(Of String)(If(dist = "", {}, {dist})))
            End If
        Next
        If found.Count = 0 Then Return Nothing

        Dim items As New List(Of String)
        For Each kv In found.OrderByDescending(Function(x) x.Key)
            Dim dists As String = String.Join(",", kv.Value.Item2.OrderBy(Function(d) d).Select(Function(d) Quote(d)))
            items.Add($"{{""version"":{Quote(kv.Key.ToString())},""prerelease"":false,""created"":{Quote(kv.Value.Item1.ToString("yyyy-MM-ddTHH:mm:ssZ"))},""distributions"":[{dists}]}}")
        Next
        Return "[" & String.Join(",", items) & "]"
    End Function

    Private Shared Function Quote(s As String) As String
        Return """" & s.Replace("\", "\\").Replace("""", "\""") & """"
    End Function

End Class

