' Rebuilds a grading group list from XML in the form ToXElement writes, and supplies the
' initialiser that creates the inner list. The string overload parses the text and forwards to the
' element overload. Both overloads set item to Nothing and return False on any failure.
Imports System.Xml.Linq
Imports [lib].net
Partial Public Class obj_GradingGroupList

   ''' <summary>
   '''    Parse XML node to create a instance of this class.
   ''' </summary>
   ''' <param name="ivNode">XElement node storing the informations to create this class instance.</param>
   ''' <param name="item">Instance of this class.</param>
   ''' <returns>Returns true if successful. False otherwise.</returns>
   Public Shared Function ParseXML(ivNode As XElement, ByRef item As obj_GradingGroupList) As Boolean
      Try
         If ivNode Is Nothing Then Exit Try
         item = New obj_GradingGroupList(True)

         'Read version
         Dim lvName As String = item.GetType.Name
         Dim loDesc As XElement
         ' Accepts the list element itself or its first descendant with that name, so the list can
         ' sit inside a larger document.
         If ivNode.Name.LocalName.Equals(lvName, StringComparison.OrdinalIgnoreCase) Then
            loDesc = ivNode
         Else
            loDesc = ivNode.Descendants(lvName).FirstOrDefault
         End If
         If loDesc Is Nothing Then Exit Try

         Dim lvVersion As String = loDesc.Element("Version")?.Value?.Trim
         Dim loVersion As Version = Nothing
         If String.IsNullOrWhiteSpace(lvVersion) OrElse Not Version.TryParse(lvVersion, loVersion) Then Exit Try

         ' Only major version 5 is read; any other version falls through to failure.
         If loVersion.Major = 5 Then
            For Each loTypeDesc In loDesc.Elements.Where(Function(x As XElement) x.Name.LocalName.StartsWith("item", StringComparison.OrdinalIgnoreCase))
               Dim loResult As obj_GradingGroupItem = Nothing
               ' Items that fail to parse are skipped without notice, but the assembled list must
               ' still pass IsValid.
               If obj_GradingGroupItem.ParseXML(loTypeDesc, loResult) Then item.Add(loResult)
            Next
            If Not item.IsValid Then Exit Try
            Return True

         End If
      Catch : End Try
      item = Nothing
      Return False
   End Function
   Public Shared Function ParseXML(ivXMLContent As String, ByRef item As obj_GradingGroupList) As Boolean
      Try
         If String.IsNullOrWhiteSpace(ivXMLContent) Then Exit Try

         Return ParseXML(XElement.Parse(ivXMLContent), item)
      Catch
      End Try
      item = Nothing
      Return False
   End Function
   Public Shared Sub ToDefault(ByRef item As obj_GradingGroupList)
      ' Replaces any existing inner list with an empty one, discarding its items.
      item._objlist = New List(Of obj_GradingGroupItem)
   End Sub

End Class
