Imports System.Xml.Linq

''' <summary>
''' Holds one template variable. An Id of Guid.Empty marks an item whose construction failed;
''' IsValid rejects it, and also rejects an empty Name or Value.
''' </summary>
Public Class obj_RuntimeVariableItem
    Implements IDisposable

    ''' <summary>
    ''' To detect redundant calls
    ''' </summary>
    Private _disposed As Boolean = False

    ''' <summary>
    ''' Instance of Safe Handle class
    ''' </summary>
    Private _handle As New Microsoft.Win32.SafeHandles.SafeFileHandle(System.IntPtr.Zero, True)

    ''' <summary>
    ''' Variable Id
    ''' </summary>
    Private _Id As Guid

    ''' <summary>
    ''' Variable Name
    ''' </summary>
    Private _Name As String

    ''' <summary>
    ''' Variable Value 
    ''' </summary>
    Private _Value As String

    ''' <summary>
    ''' Stores the variable value after make runtime init 
    ''' (only after [Variables].Init() )
    ''' </summary>
    Private _RuntimeValue As String

    ''' <summary>
    ''' Set this variable to read only into the CheckIn/CheckOut Runtime Template
    ''' this variable will not be transfered to the Physical Template
    ''' </summary>
    Private _IsReadOnly As Boolean

    ''' <summary>
    ''' Permitted chars for Variable Names
    ''' </summary>
    Public Const CharsForNames As String = "-_.0123456789abcdefghijklmnopqrstuvwxyz[]"

    ''' <summary>
    ''' Chars Permitted for Value
    ''' </summary>
    Public Const CharsForValues As String = "!#$%&'()*+,-./0123456789:;<=>?@abcdefghijklmnopqrstuvwxyz[\]^_`{|}~"

#Region "Constructor"
    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="optToDefault">Remove this argument, this is only required to identify the constructor</param>
    Public Sub New(Optional optToDefault As Boolean = True)
        ' If ToDefault throws, execution falls through to the line that clears the Id, so the item
        ' fails IsValid.
        Try
            ' Passing False skips ToDefault. DefaultProperties relies on this, because ToDefault
            ' itself calls DefaultProperties and True here would recurse without end.
            If optToDefault Then Call ToDefault(Me)
            Exit Sub
        Catch ex As Exception

        End Try
        ''Required => Fail Init (Dictionaty without Id not valid)
        Me._Id = Guid.Empty
    End Sub

    ''' <summary>
    ''' Constructor for Deep Copy
    ''' </summary>
    ''' <param name="item"></param>
    Public Sub New(item As obj_RuntimeVariableItem)
        Try
            ' A Nothing source falls through to the empty Id, giving an invalid item.
            If item Is Nothing Then Exit Try
            Call ToDefault(Me)
            Me._Id = New Guid(item.Id.ToString)
            Me._Name = item.Name
            Me._Value = item.Value
            Me._IsReadOnly = item.IsReadOnly
            ' Only read-only items get a RuntimeValue at construction; the others keep Nothing
            ' until RuntimeValue is set.
            If Me._IsReadOnly Then Me._RuntimeValue = Me._Value
            Exit Sub
        Catch ex As Exception

        End Try
        ''Required => Fail Init (Dictionaty without Id not valid)
        Me._Id = Guid.Empty
    End Sub

    ''' <summary>
    '''  Constructor with Variant Values
    ''' </summary>
    ''' <param name="ivName"></param>
    ''' <param name="ivValue"></param>
    ''' <param name="ivIsReadOnly"></param>
    Public Sub New(ivName As String, ivValue As String, ivIsReadOnly As Boolean)
        Try
            Call ToDefault(Me)
            ' Every item built from values gets a fresh Id, so two items with the same name and
            ' value still differ by Id.
            Me._Id = Guid.NewGuid
            Me._Name = ivName
            Me._Value = ivValue
            Me._IsReadOnly = ivIsReadOnly
            If Me._IsReadOnly Then Me._RuntimeValue = Me._Value
            Exit Sub
        Catch ex As Exception

        End Try
        ''Required => Fail Init (Dictionaty without Id not valid)
        Me._Id = Guid.Empty
    End Sub

#End Region

#Region "Deconstructor"
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Framework use this method to release the resource when ever it want. You have 
    ''' no idea when this method being called.But whenever it called it should releae 
    ''' all the external resource.And call the Dispose method of the base class
    ''' </summary>
    ''' <param name="disposing"></param>
    Protected Sub Dispose(ByVal disposing As Boolean)
        ' Check to see if Dispose has already been called.
        If Not Me._disposed Then
            ' If disposing equals true, dispose all managed
            ' and unmanaged resources.
            If disposing Then
                ' Dispose managed resources.
                _handle.Dispose()
            End If
            ' Note disposing has been done.
            _disposed = True
        End If
    End Sub

#End Region

#Region "Properties"
    Public Property Id As Guid
        Get
            Return Me._Id
        End Get
        Set(value As Guid)
            Me._Id = value
        End Set
    End Property

    Public Property Name As String
        Get
            Return Me._Name
        End Get
        Set(value As String)
            Me._Name = value
        End Set
    End Property

    Public Property Value As String
        Get
            Return Me._Value
        End Get
        Set(value As String)
            Me._Value = value
        End Set
    End Property

    ''' <summary>
    ''' Stores the variable value after make runtime init
    ''' </summary>
    ''' <value></value>
    Public Property RuntimeValue As String
        Get
            Return Me._RuntimeValue
        End Get
        Set(value As String)
            Me._RuntimeValue = value
        End Set
    End Property

    Public ReadOnly Property IsReadOnly As Boolean
        Get
            Return _IsReadOnly
        End Get
    End Property
#End Region

#Region "Methods"
    '' Retorna TRUE se este object é idêntico ao object [iovOtherObj]
    Public Function IsEqual(ByRef iovOtherObj As obj_RuntimeVariableItem) As Boolean
        ' Id and RuntimeValue are not compared, so a copy with another Id counts as equal. VB
        ' string "=" treats Nothing and "" as the same.
        Try
            If iovOtherObj Is Nothing Then Exit Try
            If Not Me._Name = iovOtherObj.Name Then Exit Try
            If Not Me._Value = iovOtherObj.Value Then Exit Try
            If Not Me._IsReadOnly = iovOtherObj.IsReadOnly Then Exit Try

            ''Return TRUE => equal!
            Return True

        Catch ex As Exception

        End Try
        Return False
    End Function

    ''' <summary>
    ''' Check if this Object hase a valid DATA === Return TRUE if is VALID
    ''' </summary>
    ''' <returns>Boolean</returns>
    Public Function IsValid() As Boolean
        Try
            ' RuntimeValue and IsReadOnly play no part in validity; a default item (Name and Value
            ' "") is invalid.
            If Me._Id = Guid.Empty Then Exit Try
            If String.IsNullOrWhiteSpace(Me._Name) Then Exit Try
            If String.IsNullOrWhiteSpace(Me._Value) Then Exit Try
            Return True
        Catch ex As Exception

        End Try
        Return False
    End Function

#End Region

#Region "Serialization XML"
    Public Function ToXML() As String
        Try
            Dim ioNodeXml As XElement = Me.ToXElement
            Return ioNodeXml?.ToString
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Public Function ToXElement() As XElement
        Try
            ' The root element is named after the type so ParseXML can find it at the top or among
            ' descendants.
            Dim ioXE As New XElement(Me.GetType.Name)
            ' The version written is the running assembly's; ParseXML accepts only major version
            ' 5, so output from another major version does not read back.
            ioXE.Add(New XElement("Version", System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString))
            ioXE.Add(New XElement("Id", Me._Id.ToString))
            ' Empty Name or Value elements are left out, and ParseXML then rejects the XML.
            ' IsReadOnly and RuntimeValue are never written.
            If Not String.IsNullOrWhiteSpace(Me._Name) Then ioXE.Add(New XElement("Name", Me._Name))
            If Not String.IsNullOrWhiteSpace(Me._Value) Then ioXE.Add(New XElement("Value", Me._Value))
            Return ioXE
        Catch ex As Exception

        End Try
        Return Nothing
    End Function
#End Region

#Region "Clone"
    Public Function Clone() As obj_RuntimeVariableItem
        Try
            Return New obj_RuntimeVariableItem(Me) With {.Id = Guid.NewGuid}
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

#End Region

#Region "Run Types"
    Public Function EvaluateCondition() As Boolean
        Try
            ' An empty or Nothing runtime value counts as a met condition.
            If String.IsNullOrWhiteSpace(Me._RuntimeValue) Then Return True

            Dim sOperator As String = Nothing
            Dim oArrVar() As String = Nothing
            ' "<>" is looked for first, so a text holding both operators is split on "<>".
            If Me._RuntimeValue.IndexOf("<>") >= 0 Then
                sOperator = "<>"
            ElseIf Me._RuntimeValue.IndexOf("=") >= 0 Then
                sOperator = "="
            End If
            If Not sOperator Is Nothing Then
                ' Sides are compared as written, with no trimming: "a=a" is True, "a = a" is False
                ' ("a " vs " a"), "a<>b" is True.
                oArrVar = Me._RuntimeValue.Split(sOperator, StringSplitOptions.None)
                If Not oArrVar Is Nothing Then
                    ' Any other count of parts, such as "a=b=c", or no operator at all, ends in
                    ' False.
                    If oArrVar.Length = 2 Then
                        ''
                        ''Compara operador =
                        ''
                        If sOperator = "=" Then
                            Return oArrVar(0) = oArrVar(1)
                        End If

                        ''
                        ''Compara operador <> 
                        ''
                        Return oArrVar(0) <> oArrVar(1)
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
        Return False
    End Function
#End Region

#Region "Shared"

#Region "Parse"
    Public Shared Function ParseXML(ivNode As XElement, ByRef item As obj_RuntimeVariableItem) As Boolean
        Try
            If ivNode Is Nothing Then Exit Try

            ' item is replaced at once and set to Nothing on every failure path, so the caller
            ' never gets a half-filled item.
            item = New obj_RuntimeVariableItem
            Dim nodeName As String = item.GetType.Name
            ' The name test on the node itself ignores case; the descendant search matches the
            ' name exactly.
            Dim noderoot As XElement = If(ivNode.Name.LocalName.Equals(nodeName, StringComparison.OrdinalIgnoreCase),
                                          ivNode,
                                          ivNode.Descendants(nodeName).FirstOrDefault)
            If noderoot Is Nothing Then Exit Try

            ''
            ''Check XML Version (package version)
            ''
            Dim sver As String = noderoot.Element("Version")?.Value?.Trim
            Dim oVersion As Version = Nothing
            If String.IsNullOrWhiteSpace(sver) OrElse Not Version.TryParse(sver, oVersion) Then Exit Try

            ''
            ''Get Data
            ''
            If oVersion.Major = 5 Then
                If Not lib_Parse.GuidTryParse(noderoot.Element("Id")?.Value?.Trim, item.Id) Then Exit Try
                ' Name and Value are trimmed. IsReadOnly is not read, so parsed items are never
                ' read-only and have no RuntimeValue.
                item.Name = noderoot.Element("Name")?.Value?.Trim
                If String.IsNullOrWhiteSpace(item.Name) Then Exit Try
                item.Value = noderoot.Element("Value")?.Value?.Trim
                If String.IsNullOrWhiteSpace(item.Value) Then Exit Try

                ''
                ''Return Success
                ''
                Return True
            Else
                Exit Try
            End If

        Catch ex As Exception

        End Try
        item = Nothing
        Return False
    End Function

    Public Shared Function ParseXML(ivXMLContent As String, ByRef item As obj_RuntimeVariableItem) As Boolean
        Try
            If String.IsNullOrWhiteSpace(ivXMLContent) Then Exit Try
            ' Malformed XML makes XElement.Parse throw; that is caught and reported as False.
            Return ParseXML(XElement.Parse(ivXMLContent), item)
        Catch ex As Exception

        End Try
        item = Nothing
        Return False
    End Function
#End Region

#Region "default"
    ''' <summary>
    ''' Set an default object (similar with constructor)
    ''' </summary>
    ''' <returns>obj_RuntimeVariableItem</returns>
    Public Shared Function DefaultProperties() As obj_RuntimeVariableItem
        ' The initialiser writes the private fields, as IsReadOnly has no setter. Each call yields
        ' a new Id.
        Return New obj_RuntimeVariableItem(False) With {._Id = Guid.NewGuid, .Name = "", .Value = "", .RuntimeValue = Nothing, ._IsReadOnly = False}
    End Function

    ''' <summary>
    ''' Set this class instance to default
    ''' </summary>
    Public Shared Sub ToDefault(ByRef item As obj_RuntimeVariableItem)
        With DefaultProperties()
            ' Resetting gives the item a new Id, not its former one.
            item._Id = .Id
            item.Name = .Name
            item.Value = .Value
            item.RuntimeValue = .RuntimeValue
            item._IsReadOnly = .IsReadOnly
        End With
    End Sub
#End Region

#Region "Runtime Functions"
    ''' <summary>
    ''' Check if Text is a Variable
    ''' </summary>
    ''' <param name="ivText">Text as content variable</param>
    ''' <returns>True if text is a Variable</returns>
    Public Shared Function IsVariable(ivText As String) As Boolean
        Try
            ''Check for Null
            ivText = ivText.Trim
            If String.IsNullOrWhiteSpace(ivText) Then Exit Try

            ''Check for [variable]
            If ivText.Length > (2) Then
                If ivText.StartsWith("[") AndAlso ivText.EndsWith("]") Then
                    Return True
                End If
            End If

        Catch ex As Exception

        End Try
        Return False
    End Function

    ''' <summary>
    ''' Extract Variable Name from Text
    ''' </summary>
    ''' <param name="ivText">Text that contein variable</param>
    ''' <returns>string as Variable Name</returns>
    Public Shared Function ExtractVariable(ivText As String) As String
        Try
            ''Check Nulls
            If String.IsNullOrWhiteSpace(ivText) Then Exit Try

            ''Get VariableName
            If ivText.IndexOf("[") < 0 Then Exit Try
            If ivText.IndexOf("]") < 0 Then Exit Try
            Dim bGetText As Boolean = False
            Dim sResult As String = Nothing
            ' Each "[" restarts the capture, and the first "]" ends the scan: "a[b[c]d" yields
            ' "[c]". "x]y[z]" stops at the first "]" with nothing captured and returns Nothing.
            For i As Integer = 0 To ivText.Length - 1
                If ivText.Substring(i, 1) = "[" Then
                    ''Start get variable name
                    sResult = Nothing
                    bGetText = True
                ElseIf ivText.Substring(i, 1) = "]" Then
                    ''End Variable/ Full variable with [ ] Found!
                    Exit For
                End If

                ''Save char byte
                If bGetText Then
                    sResult &= ivText.Substring(i, 1)
                End If
            Next

            ''Add "]" to variable name!
            If String.IsNullOrWhiteSpace(sResult) Then Exit Try
            ' The loop exits before storing "]", so it is added here: "x[ab]y" yields "[ab]".
            If Not sResult.EndsWith("]") Then sResult &= "]"

            Return sResult

        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Detect Predefined Functions
    ''' </summary>
    ''' <param name="ivText">Text that contains function</param>
    ''' <returns>String with Function</returns>
    Public Shared Function ExtractFunction(ivText As String) As String
        Try
            ''Check Nulls
            If String.IsNullOrWhiteSpace(ivText) Then Exit Try

            ''Get Function
            If ivText.IndexOf("{") < 0 Then Exit Try
            If ivText.IndexOf("}") < 0 Then Exit Try
            Dim bGetText As Boolean = False
            Dim sResult As String = Nothing
            ' Same rules as ExtractVariable, with braces: "a{b{c}d" yields "{c}".
            For i As Integer = 0 To ivText.Length - 1
                If ivText.Substring(i, 1) = "{" Then
                    ''Start get function name
                    sResult = Nothing
                    bGetText = True
                ElseIf ivText.Substring(i, 1) = "}" Then
                    ''End Function/ Full function with { } Found!
                    Exit For
                End If

                ''Save char byte
                If bGetText Then
                    sResult &= ivText.Substring(i, 1)
                End If
            Next

            ''Add "}" to function name!
            If String.IsNullOrWhiteSpace(sResult) Then Exit Try
            ' The closing "}" is never captured by the loop and is appended here.
            If Not sResult.EndsWith("}") Then sResult &= "}"

            Return sResult

        Catch ex As Exception

        End Try
        Return Nothing
    End Function
#End Region

#End Region

End Class
