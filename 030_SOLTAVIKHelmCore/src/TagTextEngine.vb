#Region " Imports "

Imports System.CodeDom
Imports System.CodeDom.Compiler
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions

Imports SOLTAVIK.Helm.Core.DomainRegistration
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

#End Region

''' <summary>
''' Turns a message template containing bracketed tags into text by translating it into Visual Basic
''' statements, compiling them into an in-memory assembly and running the result. ReplaceTags drives
''' the flow: ProcessData walks the template and emits statements that append to a StringBuilder
''' named Message, and CreateMethod and CreateClassDefinition wrap those statements in a static
''' CreateMessage method on Dynamic.TagTextProcessor. Tag paths are checked against the supplied
''' objects by GetProperty through TypeDescriptor, and CreatePropertyStatement turns them into
''' GetPublicPropertyValue calls. One shared instance is handed out by GetInstance, and parsing
''' state lives only in ProcessData's locals. When building, compiling or running the generated code
''' throws or fails, the caller gets the original template back.
''' </summary>
Friend NotInheritable Class TagTextEngine

#Region " Member Variables "

	''' <summary>
	''' The single shared instance, created lazily by GetInstance.
	''' </summary>
	Private Shared _engine As TagTextEngine
	Private Const ClassName As String = "TagTextEngine"

#End Region

#Region " Constructors "

	''' <summary>
	''' Private so that instances are obtained only through GetInstance.
	''' </summary>
	Private Sub New()
		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
	End Sub

#End Region

#Region " Public Methods "

	''' <summary>
	''' Creates the instance on first use and returns the same object on every later call.
	''' </summary>
	Friend Shared Function GetInstance() As TagTextEngine
		If _engine Is Nothing Then
			_engine = New TagTextEngine
		End If
		Return _engine
	End Function

	''' <summary>
	''' Wraps the generated method in namespace Dynamic, class TagTextProcessor with a public
	''' parameterless constructor. ReplaceTags later instantiates the type by the literal name
	''' "Dynamic.TagTextProcessor", so these names must change together. The imports let generated
	''' statements name the core types without qualification.
	''' </summary>
	Private Function CreateClassDefinition(ByRef MethodRef As System.CodeDom.CodeMemberMethod) As System.CodeDom.CodeNamespace

		Dim CodeNS As System.CodeDom.CodeNamespace = Nothing
		Dim CodeClass As System.CodeDom.CodeTypeDeclaration = Nothing
		Dim CodeConstructor As System.CodeDom.CodeConstructor = Nothing

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateClassDefinition", "Attempting to generate dynamic class definition.")

		CodeNS = New System.CodeDom.CodeNamespace("Dynamic")
		CodeNS.Imports.Add(New System.CodeDom.CodeNamespaceImport("System"))
		CodeNS.Imports.Add(New System.CodeDom.CodeNamespaceImport("System.Reflection"))
		CodeNS.Imports.Add(New System.CodeDom.CodeNamespaceImport("System.Text"))
		CodeNS.Imports.Add(New System.CodeDom.CodeNamespaceImport("SOLTAVIK.Base"))
		CodeNS.Imports.Add(New System.CodeDom.CodeNamespaceImport("SOLTAVIK.Base.Constants"))
		CodeNS.Imports.Add(New System.CodeDom.CodeNamespaceImport("SOLTAVIK.Helm.Core"))
		CodeNS.Imports.Add(New System.CodeDom.CodeNamespaceImport("SOLTAVIK.Helm.Core.Billing"))
		CodeNS.Imports.Add(New System.CodeDom.CodeNamespaceImport("SOLTAVIK.Helm.Core.DomainRegistration"))
		CodeNS.Imports.Add(New System.CodeDom.CodeNamespaceImport("SOLTAVIK.Helm.GatewayBase"))

		' Public and sealed; the parameterless constructor added below is what
		' Assembly.CreateInstance needs.
		CodeClass = New System.CodeDom.CodeTypeDeclaration("TagTextProcessor")
		CodeClass.TypeAttributes = TypeAttributes.Public Or TypeAttributes.Sealed
		CodeClass.IsClass = True
		CodeNS.Types.Add(CodeClass)

		CodeConstructor = New System.CodeDom.CodeConstructor()
		CodeConstructor.Attributes = System.CodeDom.MemberAttributes.Public
		CodeClass.Members.Add(CodeConstructor)

		' A Nothing method yields an empty class; ReplaceTags always passes one.
		If MethodRef IsNot Nothing Then
			CodeClass.Members.Add(MethodRef)
		End If

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateClassDefinition", "Successfully generated dynamic class definition.")

		Return CodeNS

	End Function

	''' <summary>
	''' Builds the skeleton of the generated method: a static String function whose first parameter
	''' is both typed and named after the item's type, followed by Source, Target and Referrer
	''' accounts. ProcessData emits code that refers to these exact parameter names, so renaming any
	''' of them breaks the compiled output. The body starts with only the Message declaration; the
	''' caller appends the tag statements and the return.
	''' </summary>
	Private Function CreateMethod(Name As String, ItemTypeName As String) As System.CodeDom.CodeMemberMethod

		Dim CodeMethod As System.CodeDom.CodeMemberMethod = Nothing
		Dim CodeParameter As System.CodeDom.CodeParameterDeclarationExpression = Nothing

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateMethod", "Attempting to generate dynamic method definition.")

		CodeMethod = New System.CodeDom.CodeMemberMethod
		CodeMethod.Name = Name
		' Static, so the instance passed to MethodInfo.Invoke in ReplaceTags is ignored by
		' reflection.
		CodeMethod.Attributes = System.CodeDom.MemberAttributes.Static Or System.CodeDom.MemberAttributes.Public

		CodeMethod.ReturnType = New CodeTypeReference(GetType(String))

		' Naming the parameter after its type lets a tag such as [$Widget.Name] compile to
		' Widget.GetPublicPropertyValue(...) when the item is a Widget.
		CodeParameter = New CodeParameterDeclarationExpression(New CodeTypeReference(ItemTypeName), ItemTypeName)
		CodeParameter.Direction = System.CodeDom.FieldDirection.In
		CodeMethod.Parameters.Add(CodeParameter)

		' The names Source, Target and Referrer are what ProcessData substitutes for the me.,
		' cust. and owner. prefixes.
		CodeParameter = New CodeParameterDeclarationExpression(New CodeTypeReference("Account"), "Source")
		CodeParameter.Direction = System.CodeDom.FieldDirection.In
		CodeMethod.Parameters.Add(CodeParameter)

		CodeParameter = New CodeParameterDeclarationExpression(New CodeTypeReference("Account"), "Target")
		CodeParameter.Direction = System.CodeDom.FieldDirection.In
		CodeMethod.Parameters.Add(CodeParameter)

		CodeParameter = New CodeParameterDeclarationExpression(New CodeTypeReference("Account"), "Referrer")
		CodeParameter.Direction = System.CodeDom.FieldDirection.In
		CodeMethod.Parameters.Add(CodeParameter)

		' Every statement emitted by ProcessData appends to this Message builder, and the return
		' added in ReplaceTags reads it.
		CodeMethod.Statements.Add(New CodeVariableDeclarationStatement(GetType(System.Text.StringBuilder), "Message", New CodeObjectCreateExpression(GetType(StringBuilder))))

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateMethod", "Successfully generated dynamic method definition.")

		Return CodeMethod

	End Function

	''' <summary>
	''' Produces the final text for a template. Templates without "[" are returned untouched;
	''' otherwise the template is translated, compiled with option strict and explicit on, and
	''' invoked. On compile errors, reflection failure, an exception inside the generated code or
	''' any other exception, Data itself is returned, so callers never see a partially built
	''' message.
	''' </summary>
	Friend Function ReplaceTags(Item As Base.HelmObjectBase, Source As Account, Target As Account, Referrer As Account, Data As String) As String

		Dim Method As System.CodeDom.CodeMemberMethod = Nothing
		Dim Ns As System.CodeDom.CodeNamespace
		Dim Text As String
		Dim Params As System.CodeDom.Compiler.CompilerParameters
		Dim Compiler As System.CodeDom.Compiler.CodeDomProvider = Nothing
		Dim CodeUnit As System.CodeDom.CodeCompileUnit = Nothing
		Dim Options As System.CodeDom.Compiler.CodeGeneratorOptions = Nothing
		Dim Expression As String = String.Empty
		Dim Results As System.CodeDom.Compiler.CompilerResults = Nothing
		Dim Assemb As System.Reflection.Assembly = Nothing
		Dim Parameter As Object() = Nothing
		Dim Type As System.Type = Nothing
		Dim Method2 As System.Reflection.MethodInfo = Nothing
		Dim TextObj As Object = Nothing
		Dim Message As String = String.Empty
		Dim Gen As ICodeGenerator
		Dim CodeDom2VB As System.IO.TextWriter

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ReplaceTags", "Attempting to perform Tag text replacement.")

		'Data can either be data or raw data(i.e. code)
		If Data.Contains("[") Then
			' Any exception from parsing, code generation or compilation falls to the catch at the
			' end and returns Data unchanged.
			Try
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ReplaceTags", "Attempting to create Method.")
				' With no item, the first parameter is typed String, so item-specific tags cannot
				' match the Name prefix test in ProcessData.
				If Item Is Nothing Then
					Message = "String"
				Else
					Message = Item.GetType.Name
				End If
				Method = CreateMethod("CreateMessage", Message)
				' Name here is the item's type name; ProcessData compares tag prefixes with it.
				Expression = ProcessData(Message, Item, Source, Target, Referrer, Data)
				' An empty expression means ProcessData produced no statements, so nothing is
				' compiled.
				If Expression.Length > 0 Then

					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ReplaceTags", "Template contains code - compile it")

					'Define method
					Method.Statements.Add(New CodeSnippetExpression(Expression))
					' The translated statements are inserted verbatim as one snippet, followed by
					' a return of the accumulated Message.
					Method.Statements.Add(New CodeMethodReturnStatement(New CodeSnippetExpression("Message.ToString()")))

					'Define the namesapces
					Ns = CreateClassDefinition(Method)

					'Define the code Unit
					CodeUnit = New CodeCompileUnit
					CodeUnit.Namespaces.Add(Ns)

					'Compiler setup
					Params = New CompilerParameters()
					' Strict semantics mean every emitted statement must type-check without late
					' binding, otherwise compilation fails and Data is returned.
					Params.CompilerOptions = "/optionexplicit+ /optionstrict+ /t:library"
					Params.ReferencedAssemblies.Add("system.dll")
					' Referenced assemblies are loaded from the Bin folder under
					' CoreEngine.InstallationPath.
					Params.ReferencedAssemblies.Add(CoreEngine.InstallationPath & "\Bin\SOLTAVIK.Base.dll")
					Params.ReferencedAssemblies.Add(CoreEngine.InstallationPath & "\Bin\SOLTAVIK.Helm.Core.dll")
					Params.ReferencedAssemblies.Add(CoreEngine.InstallationPath & "\Bin\SOLTAVIK.Helm.GatewayBase.dll")
					' Each call that reaches this point compiles and loads a new in-memory
					' assembly.
					Params.GenerateInMemory = True
					Params.GenerateExecutable = False
					Params.IncludeDebugInformation = False
					Compiler = New VBCodeProvider
					Options = New CodeGeneratorOptions
					Options.BlankLinesBetweenMembers = True
					Options.IndentString = "   "
					Options.BracingStyle = "C"

					'Save the Code Unit to disk
					If CBool(SOLTAVIK.Registry.RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "IsDebuggingOn", "0")) Then
						' The generated source goes to a file named after today's date, e.g.
						' 20240102.vb; File.CreateText overwrites it, so only the last template
						' written that day remains.
						CodeDom2VB = System.IO.File.CreateText(String.Format("{0}\{1}.vb", CoreEngine.InstallationPath, Date.Today.ToString("yyyyMMdd")))
						Gen = Compiler.CreateGenerator(CodeDom2VB)
						Gen.GenerateCodeFromCompileUnit(CodeUnit, CodeDom2VB, Options)
						CodeDom2VB.Close()
						CodeDom2VB.Dispose()
					End If

					'Create the Assembly
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ReplaceTags", "Attempting to compile Assembly.")
					' Errors are reported in Results.Errors rather than thrown.
					Results = Compiler.CompileAssemblyFromDom(Params, {CodeUnit})

					'If successful lets set the results and parameters
					If Results.Errors.Count = 0 Then
						Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ReplaceTags", "Successfully compiled Assembly.")
						Assemb = Results.CompiledAssembly
						' CreateInstance relies on the names fixed in CreateClassDefinition.
						TextObj = Assemb.CreateInstance("Dynamic.TagTextProcessor")
						Type = TextObj.GetType
						' Method2 stays Nothing when compilation failed, which routes to the
						' fallback below.
						Method2 = Type.GetMethod("CreateMessage")
						' When Source is one of Target's customers, the two accounts swap slots,
						' so me. tags read from Target and cust. tags from Source at run time.
						' GetProperty in ProcessData checked names against the unswapped objects.
						If Target.Customers(True).Contains(Source.AccountId) Then
							Parameter = {Item, Target, Source, Referrer}
						Else
							Parameter = {Item, Source, Target, Referrer}
						End If
					Else
						Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ReplaceTags", "Failed to compile Assembly.")
					End If

					'Invoke the dynamic method on the object instance
					If Method2 Is Nothing Then
						Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ReplaceTags", "Failed to reflect the dynamically generated Assembly Method.")
						Text = Data
					Else
						Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ReplaceTags", "Attempting to execute dynamically generated Assembly Method.")
						Try
							' Exceptions thrown inside the generated code arrive wrapped in
							' TargetInvocationException.
							Text = CStr(Method2.Invoke(TextObj, Parameter))
						Catch ex As System.Reflection.TargetInvocationException
							Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "ReplaceTags", String.Format("The exception {0} occurred while attempting to execute the dynamically generated Assembly Method.", ex.Message))
							Text = Data
						End Try
					End If

				Else
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ReplaceTags", "This is a simple tag replacment ... no compilation required")
					' Reached when the template had "[" but ProcessData emitted nothing.
					Text = Data
				End If

			Catch ex As Exception
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ReplaceTags", String.Format("The exception {0} occurred while attempting to replace tags.", ex.Message))
				' Logged at debug level only; the caller gets the unmodified template.
				Text = Data
			End Try
		Else
			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ReplaceTags", "No Tag Text was found. No replacement was performed.")
			' No "[" at all, so no tag can be present.
			Text = Data
		End If

		Return Text

	End Function

#End Region

#Region " Private Method "

	''' <summary>
	''' Translates the template into VB statement text, one statement per line. A cursor moves
	''' through Data: text up to the next "[$", "[#" or "[@" becomes a Message.Append literal;
	''' [$...] becomes a property lookup; [#if], [#else], [#end-if], [#for-each] and [#end-for-each]
	''' become If/Else/End If/loop/Next lines; [@...] reads a loop alias. Alias maps created by
	''' for-each blocks persist for the rest of the template.
	''' </summary>
	Friend Function ProcessData(Name As String, ByRef Item As Base.HelmObjectBase, ByRef Source As Account, ByRef Target As Account, ByRef Referrer As Account, Data As String) As String

		Dim Position As Integer = 0
		Dim NextPosition As Integer = 0
		Dim TagText As String = String.Empty
		Dim Expression As New StringBuilder
		Dim Keyword As String = String.Empty
		Dim EndTag As Integer = 0
		Dim Script As New StringBuilder
		Dim Aliases As SOLTAVIK.Helm.Core.Reflection.AliasMapCollection = New SOLTAVIK.Helm.Core.Reflection.AliasMapCollection
		Dim Map As SOLTAVIK.Helm.Core.Reflection.AliasMap = Nothing
		Dim UpdateMap As SOLTAVIK.Helm.Core.Reflection.AliasMap = Nothing
		Dim Literal As String = String.Empty
		Dim Mapping As String = String.Empty
		Dim TargetName As String = String.Empty
		Dim AliasName As String
		Dim Length As Integer
		Dim IsFakeIt As Boolean = False
		Dim Characters() As Char
		Dim Values() As String
		Dim FakeValues() As String
		Dim Parameters() As String

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ProcessData", "Attempting to process script data.")

		' Double quotes become single quotes so template text can sit inside generated VB string
		' literals; CreatePropertyStatement strips the single quotes again from path arguments.
		Data = Data.Replace(Chr(34), Chr(39))
		If Data.Contains("[") Then

			' Each branch below must move Position forward, or this loop does not end.
			Do While Position <> Data.Length

				' At the final character only one character is read, keeping ToCharArray in range.
				If Data.Length - Position = 1 Then 'This is the last character
					Length = 1
				Else
					Length = 2
				End If

				Characters = Data.ToCharArray(Position, Length)
				Select Case New String(Characters)

					' Property tag, e.g. [$me.Email('path')] splits into "me.Email" and "'path'"
					' once the bracket and dollar characters are trimmed and the parentheses used
					' as separators.
					Case "[$"

						'method, property
						NextPosition = Data.IndexOf("]"c, Position) + 1
						Values = Data.Substring(Position, NextPosition - Position).Trim("[$]".ToCharArray).Split("()".ToCharArray, StringSplitOptions.RemoveEmptyEntries)

						' The prefix picks the object: me. to Source, cust. to Target, owner. to
						' Referrer and mylogin. to SystemSetting.CurrentLogin; the prefix is
						' replaced by that name in the generated call.
						If Values(0).StartsWith("me.", True, Nothing) Then
							Expression.AppendFormat("Message.AppendFormat({0}){1}", GetInstance.CreatePropertyStatement(Values, "Source"), System.Environment.NewLine)
						ElseIf Values(0).StartsWith("cust.", True, Nothing) Then
							Expression.AppendFormat("Message.AppendFormat({0}){1}", GetInstance.CreatePropertyStatement(Values, "Target"), System.Environment.NewLine)
						ElseIf Values(0).StartsWith("owner.", True, Nothing) Then
							Expression.AppendFormat("Message.AppendFormat({0}){1}", GetInstance.CreatePropertyStatement(Values, "Referrer"), System.Environment.NewLine)
						ElseIf Values(0).StartsWith("mylogin.", True, Nothing) Then
							Expression.AppendFormat("Message.AppendFormat({0}){1}", GetInstance.CreatePropertyStatement(Values, "SystemSetting.CurrentLogin"), System.Environment.NewLine)
						ElseIf Values(0).StartsWith(Name & ".", True, Nothing) Then
							' A prefix equal to the item's type name is kept as written, because
							' the item parameter carries that name.
							Expression.AppendFormat("Message.AppendFormat({0}){1}", GetInstance.CreatePropertyStatement(Values, Nothing), System.Environment.NewLine)
						ElseIf ("Fake" & Values(0)).StartsWith(Name & ".", True, Nothing) Then
							' When the item type is named Fake plus the tag's prefix, e.g.
							' FakeWidget for [$Widget.Name], the first segment is rewritten on a
							' copy so the call targets the FakeWidget parameter.
							ReDim FakeValues(Values.Length - 1)
							Values.CopyTo(FakeValues, 0)
							FakeValues(0) = "Fake" & FakeValues(0)
							Expression.AppendFormat("Message.AppendFormat({0}){1}", GetInstance.CreatePropertyStatement(FakeValues, Nothing), System.Environment.NewLine)
						Else
							' An unrecognised prefix is written back as literal "[$...]" text;
							' only the first segment is passed to String.Format, so any
							' parenthesised part is dropped.
							Expression.AppendFormat("Message.AppendFormat({0}){1}", String.Format("""[${0}]""", Values), System.Environment.NewLine)
						End If

						'Update Position
						Position = NextPosition

					' Block keyword; the tag runs up to the closing "#]" and is lowercased before
					' matching.
					Case "[#"

						'Get the keyword and trim the leading and trailing tags
						NextPosition = Data.IndexOf("#]", Position) + 2
						Keyword = Data.Substring(Position, NextPosition - Position).ToLower

						If Keyword.StartsWith("[#if", True, Nothing) Then

							' The condition loses the characters of "[#if]" at both ends and all
							' spaces, leaving e.g. ([$me.status]=[$literal.active]).
							TagText = Keyword.Trim("[#if]".ToCharArray).Replace(" ", String.Empty)
							' Each operand adds a name and an object argument to this
							' CompareValues call; the operator text is passed last.
							Script.Append("HelmObjectBase.CompareValues(")

							' Starting at 1 and stopping one short of the end skips the enclosing
							' parentheses.
							For Index As Integer = 1 To TagText.Length - 2

								If TagText(Index) = "["c Then

									' An operand is a bracketed tag; its closing "]" marks where
									' the scan resumes.
									EndTag = TagText.IndexOf("]"c, Index)

									'Validate tag properties
									Values = TagText.Substring(Index, EndTag - Index + 1).Trim("[]".ToCharArray).Split("()".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
									' GetProperty checks the lowercased path against the object
									' and returns the property's real casing, e.g. $me.status
									' gives "Status", emitted as "Status", Source.
									If Values(0).StartsWith("$me", True, Nothing) Then
										Script.AppendFormat("""{0}"", Source,", GetProperty(CObj(Source), String.Empty, Values(0)))
									ElseIf Values(0).StartsWith("$cust", True, Nothing) Then
										Script.AppendFormat("""{0}"", Target,", GetProperty(CObj(Target), String.Empty, Values(0)))
									ElseIf Values(0).StartsWith("$owner", True, Nothing) Then
										Script.AppendFormat("""{0}"", Referrer,", GetProperty(CObj(Referrer), String.Empty, Values(0)))
									ElseIf Values(0).StartsWith("$literal", True, Nothing) Then
										' Literal operands pass the marker "$literal" and the text
										' after the first dot, e.g. "active".
										Script.AppendFormat("""$literal"", ""{0}"", ", Values(0).Substring(Values(0).IndexOf(".") + 1))
									ElseIf Values(0).StartsWith("$") Then
										' Any other $ path is resolved against the item and paired
										' with the item parameter's name.
										Script.AppendFormat("""{0}"", {1}, ", GetProperty(CObj(Item), String.Empty, Values(0)), Name)
									ElseIf Values(0).StartsWith("@") Then

										'Handle Aliases
										If Aliases.Contains(Values(0).Substring(0, Values(0).IndexOf("."c)), UpdateMap) Then
											' An alias defined by an enclosing for-each passes the
											' remaining path and the alias target.
											Script.AppendFormat("""{0}"", {1},", Values(0).Substring(Values(0).IndexOf("."c) + 1), UpdateMap.Target)
										Else
											Script.AppendFormat("""{0}""", Values(0))
										End If

									Else
										' Operands with no recognised prefix are treated as
										' literals.
										Script.AppendFormat("""$literal"", ""{0}"",", Values(0).Substring(Values(0).IndexOf(".") + 1))
									End If
									' The loop's own increment then steps past the "]".
									Index = EndTag
								Else
									'This is string value literal
									Literal = TagText.Substring(Index, TagText.IndexOf("["c, Index) - Index)
									' Text between operands is the comparison operator; it is kept
									' in Literal for the closing argument, and the scan continues
									' at the next "[".
									Index += Literal.Length - 1
								End If

							Next
							' E.g. If HelmObjectBase.CompareValues("Status", Source,"$literal",
							' "active", "=") Then.
							Expression.AppendFormat("If {0} ""{1}"") Then{2}", Script, Literal, System.Environment.NewLine)

							'Update Position
							Position = NextPosition

						ElseIf Keyword.StartsWith("[#else", True, Nothing) Then

							Expression.AppendFormat("Else{0}", System.Environment.NewLine)

							'Update Position
							Position = NextPosition

						ElseIf Keyword.StartsWith("[#end-if", True, Nothing) Then

							Expression.AppendFormat("End If{0}", System.Environment.NewLine)

							'Update Position
							Position = NextPosition

						ElseIf Keyword.StartsWith("[#for-each", True, Nothing) Then

							' Expected form ([<property>], [<alias>(<target>)]); after stripping
							' the parentheses and splitting on brackets, Parameters(0) is the
							' property, Parameters(1) the separator and Parameters(2) the alias.
							TagText = Keyword.Trim("[#for-each]".ToCharArray).Replace(" ", String.Empty)

							'Validate parameters, format must be ([<property>], <name>)
							Parameters = TagText.Substring(1, TagText.Length - 2).Split("[]".ToCharArray, StringSplitOptions.RemoveEmptyEntries)

							' Reset per block so an earlier fake loop does not mark this one.
							IsFakeIt = False

							'property, context
							If Parameters(0).StartsWith("$me", True, Nothing) Then
								' With a prefix, GetProperty returns a qualified path, e.g.
								' $cust.domains becomes Target.Domains.
								Mapping = GetProperty(CObj(Source), "Source", Parameters(0))
							ElseIf Parameters(0).StartsWith("$cust", True, Nothing) Then
								Mapping = GetProperty(CObj(Target), "Target", Parameters(0))
							ElseIf Parameters(0).StartsWith("$owner", True, Nothing) Then
								Mapping = GetProperty(CObj(Referrer), "Referrer", Parameters(0))
							ElseIf Parameters(0).StartsWith("$" & Name, True, Nothing) Then
								Mapping = GetProperty(CObj(Item), Name, Parameters(0))
								'Is this a custom block that we are faking?
							ElseIf Parameters(0).StartsWith("$") AndAlso ("$Fake" & Parameters(0).Substring(1)).StartsWith("$" & Name, True, Nothing) Then
								Mapping = GetProperty(CObj(Item), Name, Parameters(0))
								IsFakeIt = True
							ElseIf Parameters(0).StartsWith("@") Then
								' An alias as the source means a nested loop over a field of an
								' outer loop's alias.
								Mapping = Parameters(0)
							End If

							'Identify whether this is a map or if we are replacing an existing one
							If Not Aliases.Contains(Parameters(2).Substring(0, Parameters(2).IndexOf("("c)), UpdateMap) Then

								'Create a new map
								If IsFakeIt Then
									'Insert a "fake" into the forEach statment - important to identify this is a fake
									AliasName = Parameters(2).Substring(0, Parameters(2).IndexOf("("c))
									' For a fake item the target text, which begins at "(", gets
									' "Fake" inserted after the parenthesis.
									TargetName = Parameters(2).Substring(Parameters(2).IndexOf("("c))
									TargetName = TargetName.Insert(1, "Fake")

									' Mapping is assigned below before the map joins the
									' collection.
									Map = New SOLTAVIK.Helm.Core.Reflection.AliasMap(AliasName, TargetName)
								Else
									Map = New SOLTAVIK.Helm.Core.Reflection.AliasMap(Parameters(2).Substring(0, Parameters(2).IndexOf("("c)), Parameters(2).Substring(Parameters(2).IndexOf("("c)))
								End If

								'Now handle the above case
								If Aliases.Contains(Mapping.Substring(0, Mapping.IndexOf("."c)), UpdateMap) Then
									' When the source path starts with a known alias, e.g.
									' @d.children, the alias is swapped for that map's target
									' followed by .children.
									Map.Mapping = UpdateMap.Target & Mapping.Substring(Mapping.IndexOf("."c))
								Else
									Map.Mapping = Mapping
								End If

								'Add the map to the aliases collection
								Aliases.Add(Map)

							End If

							' The map's text is emitted as the opening line of the block that
							' [#end-for-each] closes with Next.
							Expression.AppendFormat("{0}{1}", Map.ToString, System.Environment.NewLine)

							'Update Position
							Position = NextPosition

						ElseIf Keyword.StartsWith("[#end-for-each", True, Nothing) Then

							' Ends the innermost open loop.
							Expression.AppendFormat("Next{0}", System.Environment.NewLine)

							'Update Position
							Position = NextPosition

						End If

					' Reads a field of a loop alias, e.g. [@d.name].
					Case "[@"

						'Get the keyword and trim the leading and trailing tags
						NextPosition = Data.IndexOf("]", Position) + 1
						Keyword = Data.Substring(Position, NextPosition - Position).ToLower

						' The alias is the text between "[" and the first dot.
						If Aliases.Contains(Keyword.Substring(1, Keyword.IndexOf("."c) - 1), UpdateMap) Then

							' The alias is replaced by its map's target as the object of the
							' GetPublicPropertyValue call.
							Expression.AppendFormat("Message.AppendFormat({0}){1}", GetInstance.CreatePropertyStatement(Keyword.Split("[]".ToCharArray, StringSplitOptions.RemoveEmptyEntries), UpdateMap.Target), System.Environment.NewLine)

						Else

							'This an "undefined" mapping and therefore cannot be validated
							Expression.AppendFormat("""{0}""", Keyword)

						End If

						'Update Position
						Position = NextPosition

					' Plain text up to the next "[" that actually starts a tag.
					Case Else
						'This must be a string data
						NextPosition = Data.IndexOf("["c, Position)
						If (NextPosition <> -1) Then
							' A "[" not followed by #, $ or @ is ordinary text, so the search
							' moves on to the next "[".
							Do While Not "#$@".Contains(Data(NextPosition + 1))
								NextPosition += 1
								NextPosition = Data.IndexOf("["c, NextPosition)
								If NextPosition = -1 Then
									'If next position = -1 then this is the last occurance of '[' and therefore cannot be a tag.
									Exit Do
								End If
							Loop
						End If
						' No further tag: the rest of Data is the final literal.
						If NextPosition = -1 Then

							'This must be the last string substitution.
							TagText = Data.Substring(Position, Data.Length - Position).Replace(System.Environment.NewLine, """ & Environment.NewLine & """)
							Expression.Append("Message.Append(""" & TagText & """)" & System.Environment.NewLine)

							'This is the end of the script, therefore - this must be the end of line
							Position = Data.Length

						Else
							' The literal ends just before the tag found above.
							TagText = Data.Substring(Position, NextPosition - Position)
							If TagText.Contains(System.Environment.NewLine) Then
								Expression.Append("Message.Append(""" & TagText.Replace(System.Environment.NewLine, """ & Environment.NewLine & """) & """)" & System.Environment.NewLine)
							Else
								Expression.Append("Message.Append(""" & TagText & """)" & System.Environment.NewLine)
							End If
							Position = NextPosition
						End If
				End Select

				' Script holds only the CompareValues text of the current [#if], so it is cleared
				' after every step.
				Script.Remove(0, Script.Length)

			Loop

		End If

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ProcessData", "Finished processing script data.")

		' Empty only if Data had no "[" after the quote replacement.
		Return Expression.ToString

	End Function

	''' <summary>
	''' Builds the text of a GetPublicPropertyValue call from a split tag. Variable(0) is
	''' "object.property" and an optional Variable(1) is a path argument. NativeName, when given,
	''' replaces everything before the first dot, e.g. me.Email with "Source" gives
	''' Source.GetPublicPropertyValue("Email", String.Empty). Variable(0) is changed in the caller's
	''' array too.
	''' </summary>
	Private Function CreatePropertyStatement(Variable As String(), NativeName As String) As String

		Dim Property_Value As New StringBuilder
		Dim ArrayIndex As Integer

		' Errors are logged, not thrown, so one bad tag does not abort the whole translation here.
		Try

			'If the native name is passed in, then use it and create a method.
			If NativeName IsNot Nothing Then
				' Replace the field identifier by the NativeName to match .NET property
				Variable(0) = NativeName & Variable(0).Substring(Variable(0).IndexOf(".", 0))
			End If

			'Xth Level - support
			If Variable.Length = 1 Then

				'Process like this, Customer.Emailaddress, Nothing
				Property_Value.AppendFormat("{0}.GetPublicPropertyValue(""{1}"", String.Empty)", Variable(0).Substring(0, Variable(0).IndexOf("."c, 0)), Variable(0).Substring(Variable(0).IndexOf("."c, 0) + 1))

			Else
				'Process like this, Customer.Company, "/div/span/a"
				Property_Value.AppendFormat("{0}.GetPublicPropertyValue(""{1}"", ""{2}"")", Variable(0).Substring(0, Variable(0).IndexOf("."c, 0)), Variable(0).Substring(Variable(0).IndexOf("."c, 0) + 1), Variable(1).Replace("'", ""))

			End If

		Catch ex As Exception
			'This exception needs to be trapped here, because we don't really want to throw
			Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePropertyStatement", String.Format("The exception {0} occurred while attempting to create a Property Statement.", ex.Message))

			'Don't replace the tag but, ensure that the tags are removed.
			Property_Value.Remove(0, Property_Value.Length)
			' Fallback output is the tag segments joined without brackets, placed inside the
			' caller's AppendFormat.
			For ArrayIndex = 0 To Variable.Length - 1
				Property_Value.Append(Variable(ArrayIndex))
			Next

		End Try

		Return Property_Value.ToString

	End Function

	''' <summary>
	''' Checks a dotted tag path against the object's properties and returns the path with the real
	''' property names. The first segment is the tag prefix and is skipped, e.g. $me.address.city
	''' yields Address.City, or Source.Address.City when Prefix is "Source". A missing property ends
	''' the walk and appends the whole Name in quotes, so the value is compared as a literal.
	''' </summary>
	Private Function GetProperty(ByRef obj As Object, Prefix As String, Name As String) As String

		Dim Expression As New StringBuilder
		Dim PropertyDescriptor As PropertyDescriptor = Nothing
		Dim PropertyDescriptorColl As PropertyDescriptorCollection = Nothing
		Dim Completed As Boolean = False
		Dim ArrayIndex As Integer = 1
		' Values(0) is the prefix such as $me, which is why the walk below starts at index 1.
		Dim Values As String() = Name.Split(".".ToCharArray, StringSplitOptions.RemoveEmptyEntries)

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperty", String.Format("Attempting to retreive property {0}.", Name))

		'Get all the type properties
		PropertyDescriptorColl = TypeDescriptor.GetProperties(obj)

		' Find ignores case because ProcessData lowercases block tags before they reach here.
		Do
			'find the named field
			PropertyDescriptor = PropertyDescriptorColl.Find(Values(ArrayIndex), True)

			If PropertyDescriptor Is Nothing Then
				'This is value is a literal.
				'1. The custom field was deleted after the item was added to the helm document
				'2. This template is a fake session and the real template will be provided when STaging.
				Expression.AppendFormat("""{0}""", Name)
				' Stops the walk; later segments are not examined.
				Completed = True
			Else

				'Append to the expression the property descriptor
				Expression.AppendFormat("{0}.", PropertyDescriptor.Name)

				' The last segment is the property itself; earlier ones are intermediate objects.
				If ArrayIndex = Values.Length - 1 Then

					'This must be the property
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperty", String.Format("Located Public Property {0}", Name))
					' The prefix is inserted only once, at the front, after the full path is
					' known.
					If Prefix.Length <> 0 Then Expression.Insert(0, String.Format("{0}.", Prefix), 1)
					' Drops the trailing dot added by the last segment.
					Expression.Remove(Expression.Length - 1, 1)
					Completed = True

				Else

					'This is part of the walk until the property is located.
					obj = PropertyDescriptor.GetValue(obj)
					' Moves to the nested property's properties; obj is reassigned, but callers
					' pass CObj(...) expressions, so their own variables are not changed.
					PropertyDescriptorColl = PropertyDescriptor.GetChildProperties()

				End If
			End If

			' Advances to the next path segment.
			ArrayIndex += 1

		Loop While Not Completed

		' Either a dotted property path or a quoted literal name.
		Return Expression.ToString

	End Function

#End Region

End Class
