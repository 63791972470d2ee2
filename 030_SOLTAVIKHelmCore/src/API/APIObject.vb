' Answers a slash-separated path query over a tree of data objects and returns the matches as XML.
' Run cleans the property list and the path, then passes the path segments to the root
' APIDataObject. AddChildren resolves each segment by reflection to a property or a parameterless
' method, wraps what it yields as child APIDataObjects linked back to their parent, recurses on
' the rest of the path, and collects the objects where each branch stops. Run then writes one item
' element per collected object under a Results root, filling attributes through GetValue on the
' object or, failing that, on its ancestors. The root wrapper is built once per HelmAPI and keeps
' the children attached by every Run.
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Base
Imports System.Text
Imports System.Xml
Imports System.Xml.XPath

Namespace API

    Public Class HelmAPI

        Private _rootObject As APIDataObject

        Public Sub New(ByVal LoginObj As Login)
            _rootObject = New APIDataObject(LoginObj)

        End Sub

        ''' <summary>
        ''' Returns its output through the ByRef XML parameter and returns a newly created Result.
        ''' SelectXPath names members to follow from the login object, for example "Users/Roles",
        ''' and SelectionProperties is a comma-separated list of member names to output.
        ''' </summary>
        Public Function Run(ByVal SelectXPath As String, ByVal SelectionProperties As String, ByRef XML As String) As Result
            Dim retObj As New Result()
            Dim resultObjDataList As APIDataObjects
            Dim currProperties() As String
            Dim currObjData As APIDataObject
            Dim doCount As Boolean = True
            Dim baseObject As Object
            Dim pathSplit() As String
            Dim Full As Boolean = False
            Dim resultsNode As XmlElement
            Dim arrPathParts As New ArrayList

            Dim sb As StringBuilder
            Dim xmlDoc As New XmlDocument()
            Dim arrSelectionProperties As New ArrayList()

            baseObject = Nothing

            ' Entries are trimmed and blanks are dropped, so " Name, ,Id" gives Name and Id, and
            ' an empty string gives items with no attributes.
            currProperties = SelectionProperties.Split(","c)
            For Each currProperty As String In currProperties
                currProperty = currProperty.TrimStart().TrimEnd()
                If currProperty.Length > 0 Then
                    arrSelectionProperties.Add(currProperty)
                End If
            Next


            ' Only a slash at index 0 is skipped. The split below also discards empty segments, so
            ' "/Users//Roles/" still yields just Users and Roles.
            sb = New StringBuilder()
            For i As Integer = 0 To SelectXPath.Length - 1
                If (i > 0) Or (SelectXPath(i) <> "/"c) Then
                    sb.Append(SelectXPath(i))
                End If
            Next

            SelectXPath = sb.ToString()

            pathSplit = SelectXPath.Split("/"c)
            For Each currPathPart As String In pathSplit
                If currPathPart.Length > 0 Then
                    arrPathParts.Add(currPathPart)
                End If
            Next

            resultObjDataList = New APIDataObjects()

            ' Fills resultObjDataList with the objects where the walk ended.
            _rootObject.AddChildren(arrPathParts, resultObjDataList)


            xmlDoc = New XmlDocument()

            resultsNode = xmlDoc.CreateElement("Results")
            xmlDoc.AppendChild(resultsNode)

            For Each currObjData In resultObjDataList
                GenerateObjectOutput(currObjData, arrSelectionProperties, xmlDoc, resultsNode)


            Next

            ' The document is indented and written without an XML declaration, so the returned
            ' string starts at the Results element.
            sb = New StringBuilder()
            Dim settings = New XmlWriterSettings()
            settings.OmitXmlDeclaration = True
            settings.Indent = True
            Dim writer = XmlWriter.Create(sb, settings)
            xmlDoc.Save(writer)
            writer.Close()


            'Return the xml
            XML = sb.ToString()

            Return retObj

        End Function

        ''' <summary>
        ''' Adds one item element with one attribute per requested property the object has.
        ''' A property the object lacks is taken from the nearest object above it on the walked
        ''' path, and left out when none has it. The requested text becomes the attribute name,
        ''' so it must be a valid XML name or CreateAttribute throws.
        ''' </summary>
        Private Sub GenerateObjectOutput(ByVal CurrObject As APIDataObject, ByVal SelectProperties As ArrayList, ByVal XmlDoc As XmlDocument, ByVal ParentEl As XmlElement)
            Dim el As XmlElement
            Dim att As XmlAttribute
            Dim CurrProperty As String
            Dim CurrValue As String
            Dim pathSplit() As String
            Dim lookupObject As APIDataObject

            'Loop through the requested properties
            el = XmlDoc.CreateElement("item")
            ParentEl.AppendChild(el)


            ' The whole requested text, dots included, is looked up as one member name, so a
            ' dotted name such as "User.Name" does not reach into a related object.
            For Each CurrProperty In SelectProperties
                'Check whether the property is on the current object or its parent
                pathSplit = CurrProperty.Split("."c)
                If pathSplit.Length = 1 Then
                    'Current Object Property Level
                End If
                'Loop up through the objects, in case the property in requested in a parent object.
                lookupObject = CurrObject
                ' GetValue returns Nothing only when the type has no member of that name. A field,
                ' a method or a property holding null returns an empty string, which stops the
                ' climb and writes an empty attribute. For example, asking for Name on a role
                ' whose type lacks it copies the Name of the user above it.
                Do
                    CurrValue = lookupObject.GetValue(CurrProperty)
                    If Not CurrValue Is Nothing Then
                        att = XmlDoc.CreateAttribute(CurrProperty)
                        att.Value = CurrValue
                        el.Attributes.Append(att)
                        Exit Do
                    End If
                    'Coninue if no object found containing the requested property
                    lookupObject = lookupObject.ParentObject
                Loop While Not lookupObject Is Nothing
            Next

        End Sub

        Friend Function RootDataObject() As APIDataObject
            Return _rootObject
        End Function

    End Class

    ''' <summary>
    ''' Wraps one data object in the result tree, holding its parent wrapper for upward lookups and
    ''' the child wrappers created while walking a path.
    ''' </summary>
    Friend Class APIDataObject
        Private _parentDataObject As APIDataObject
        Private _childDataObjects As New APIDataObjects()
        Private _thisObject As HelmDataObject
        Private _parentObject As APIDataObject
        Private _name As String

        Public ReadOnly Property Name() As String
            Get
                Return _name
            End Get
        End Property

        Public Sub New(ByVal HelmObject As HelmDataObject)
            Me.New(Nothing, HelmObject)
        End Sub
        Public Sub New(ByVal ParentObject As APIDataObject, ByVal HelmObject As HelmDataObject)
            _parentObject = ParentObject
            _thisObject = HelmObject
            ' Name is the runtime type name of the wrapped object, not a value read from it.
            _name = HelmObject.GetType().Name

        End Sub

        ''' <summary>
        ''' Looks up public members by exact, case-sensitive name after trimming. Only properties
        ''' yield a value, converted with ToString.
        ''' </summary>
        Public Function GetValue(ByVal PropertyName As String) As String
            Dim currMember As System.Reflection.MemberInfo
            Dim retVal As String = ""
            Dim members() As System.Reflection.MemberInfo
            Dim currField As System.Reflection.PropertyInfo
            PropertyName = PropertyName.TrimStart().TrimEnd()
            members = Me._thisObject.GetType().GetMember(PropertyName)

            If members.Length > 0 Then
                currMember = members(0)
                If Not currMember Is Nothing Then
                    If currMember.MemberType = System.Reflection.MemberTypes.Property Then
                        currField = Me._thisObject.GetType().GetProperty(PropertyName)
                        Dim propValue As Object = currField.GetValue(Me._thisObject, Nothing)
                        If Not propValue Is Nothing Then retVal = propValue.ToString()
                    ElseIf currMember.MemberType = System.Reflection.MemberTypes.Field Then

                    End If

                    Return retVal
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        End Function


        ''' <summary>
        ''' Exposes reflection data for the wrapped object's type. The default indexer returns every
        ''' public member with the given name, or an empty array when there is none.
        ''' </summary>
        Default Public ReadOnly Property MemberInfo(ByVal MemberName As String) As System.Reflection.MemberInfo()
            Get
                Return _thisObject.GetType().GetMember(MemberName)

            End Get
        End Property

        Public ReadOnly Property MethodInfo(ByVal MethodName As String) As System.Reflection.MethodInfo
            Get
                Return _thisObject.GetType().GetMethod(MethodName)

            End Get
        End Property

        Public ReadOnly Property PropertyInfo(ByVal PropertyName As String) As System.Reflection.PropertyInfo
            Get
                Return _thisObject.GetType().GetProperty(PropertyName)

            End Get
        End Property
        Public ReadOnly Property ChildDataObjects() As APIDataObjects
            Get
                Return _childDataObjects
            End Get
        End Property

        Public ReadOnly Property ParentObject() As APIDataObject
            Get
                Return _parentObject
            End Get
        End Property
        ''' <summary>
        ''' Walks arrProperties from this object. The first segment is resolved, each resulting
        ''' object is wrapped as a child and walked with the remaining segments, and an object left
        ''' without children is added to arrReportObjects. For example, for Users/Roles where the
        ''' first user has two roles and the second has none, both roles and the second user are
        ''' reported.
        ''' </summary>
        Public Sub AddChildren(ByVal arrProperties As ArrayList, ByVal arrReportObjects As APIDataObjects)
            Dim CurrObject As Object
            Dim strPropName As String
            Dim MemInfo As System.Reflection.MemberInfo()
            Dim PropInfo As System.Reflection.PropertyInfo
            Dim MethInfo As System.Reflection.MethodInfo
            Dim MethParams As System.Reflection.ParameterInfo()
            Dim RemainingPath As ArrayList
            Dim i As Integer
            Dim currChildObject As HelmDataObject
            Dim newParentDataObject, newChildDataObject As APIDataObject

            If arrProperties.Count > 0 Then
                strPropName = CType(arrProperties(0), String)

                ' Several cases stop the walk here and report this object: a segment that names no
                ' member, a property returning null or a non-object value, or a method with
                ' parameters or another return type.
                MemInfo = Me._thisObject.GetType().GetMember(strPropName)

                If MemInfo.Length > 0 Then
                    CurrObject = Nothing
                    If MemInfo(0).MemberType = System.Reflection.MemberTypes.Property Then
                        PropInfo = Me._thisObject.GetType().GetProperty(strPropName)
                        CurrObject = PropInfo.GetValue(Me._thisObject, Nothing)
                    ElseIf MemInfo(0).MemberType = System.Reflection.MemberTypes.Method Then
                        MethInfo = Me._thisObject.GetType().GetMethod(strPropName)
                        MethParams = MethInfo.GetParameters()
                        If MethParams.Length = 0 Then
                            ' Only parameterless methods whose return type is assignable to
                            ' HelmDataObject or to the closed type HelmObjectList(Of IHelmObject)
                            ' are invoked. Properties are read whatever their type.
                            If GetType(HelmDataObject).IsAssignableFrom(MethInfo.ReturnType) OrElse GetType(HelmObjectList(Of IHelmObject)).IsAssignableFrom(MethInfo.ReturnType) Then
                                CurrObject = MethInfo.Invoke(Me._thisObject, Nothing)
                            Else
                                'Ignore methods that do not return data objects or lists of them.
                            End If
                        Else
                            'Ignore complex Methods, those with params. 
                        End If


                    End If

                    If Not CurrObject Is Nothing Then
                        ' Copies segments 1 onward, so every child walks the same remaining path
                        ' without altering the caller's list.
                        RemainingPath = New ArrayList
                        For i = 1 To arrProperties.Count - 1
                            RemainingPath.Add(arrProperties(i))
                        Next
                        ' IsSubclassOf is strict and uses the closed generic type, so only objects
                        ' whose class derives from HelmObjectList(Of IHelmObject) are walked as
                        ' lists. Each item is converted to HelmDataObject, and an item that is not
                        ' one throws InvalidCastException.
                        If CurrObject.GetType().IsSubclassOf(GetType(HelmObjectList(Of IHelmObject))) Then
                            'CurrObject is a list of objects
                            'loop recurring on each list item.
                            For Each currChildObject In DirectCast(CurrObject, HelmObjectList(Of IHelmObject))
                                'Create Object and add as child
                                newChildDataObject = New APIDataObject(Me, currChildObject)
                                ' The child finishes its own walk, reporting its leaves, before it
                                ' is attached here, so leaves are reported depth first in
                                ' enumeration order.
                                newChildDataObject.AddChildren(RemainingPath, arrReportObjects)
                                Me.ChildDataObjects.Add(newChildDataObject)

                            Next
                        ElseIf CurrObject.GetType().IsSubclassOf(GetType(HelmDataObject)) Then
                            'CurrObject is a single object
                            'Create Object and add as child
                            newParentDataObject = New APIDataObject(Me, DirectCast(CurrObject, HelmDataObject))
                            newParentDataObject.AddChildren(RemainingPath, arrReportObjects)
                            Me.ChildDataObjects.Add(newParentDataObject)
                        Else
                            'Do nothing for string values. They will be taken care of by the GetValue Function
                        End If

                    End If
                Else
                    'MemInfo length = 0 (there are no members with that name.)
                    'Do nothing

                End If
            End If


            'Only add object to reportObjects when there are no more children.
            If Me.ChildDataObjects.Count = 0 Then
                ' The count includes children added by earlier walks. This matters only for the
                ' root, since every other wrapper is created fresh on each walk.
                arrReportObjects.Add(Me)
            End If

        End Sub




    End Class

    ''' <summary>
    ''' A named list of wrappers, used both for child lists and for the report list.
    ''' </summary>
    Friend Class APIDataObjects
        Inherits List(Of APIDataObject)

    End Class


End Namespace
