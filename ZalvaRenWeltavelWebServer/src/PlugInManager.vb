' Finds plug-in classes in the DLLs of a Plugins folder under the web app's data directory,
' creates one instance of each, and keys them by class name. It also collects the template files
' from that folder. The CallPlugIn overloads run one given plug-in, show any exception in a modal
' error form and turn it into a fixed status. The Pre and Post hooks scan every loaded plug-in of
' the matching type. LoadPlugIns must run before the hooks are useful, since until then PlugIns is
' empty and Templates is Nothing.
#Region " Imports "

Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp

#End Region

Public Class PlugInManager

#Region " Properties "

       Public ReadOnly Property PlugInsPath As String
       ''' <summary>
       ''' Starts as an empty, case-sensitive dictionary; LoadPlugIns swaps in a case-insensitive
       ''' one keyed by each plug-in's Classname.
       ''' </summary>
       Public ReadOnly Property PlugIns As New Dictionary(Of String, WeltavelWebPlugIn)
	''' <summary>
	''' Stays Nothing until LoadPlugIns assigns it.
	''' </summary>
	Public ReadOnly Property Templates As List(Of WeltavelWebTemplate)

#End Region

#Region " Functions "

	''' <summary>
	''' Shared, so it works without an instance: a DataDirectory of "D:\Data" gives
	''' "D:\Data\Plugins".
	''' </summary>
	Public Shared Function GetPluginsDirectoryName() As String
		Return String.Format("{0}\Plugins", WebApp.DataDirectory)
	End Function
	''' <summary>
	''' Only stores the path; nothing is loaded until LoadPlugIns is called.
	''' </summary>
	Public Sub New()
           _PlugInsPath = GetPluginsDirectoryName()
       End Sub

	''' <summary>
	''' Returns 0 on success, or on failure whatever rzErr.AddError returns. The first failing DLL
	''' ends the load: plug-ins from earlier DLLs stay in PlugIns, and no templates are collected.
	''' </summary>
	Public Function LoadPlugIns(ByRef rzErr As ErrorInfo) As Integer

           Try

               If Not IO.Directory.Exists(PlugInsPath) Then
                   IO.Directory.CreateDirectory(PlugInsPath)
               End If

               ' Both collections are rebuilt on each call, so a reload drops earlier entries;
               ' with OrdinalIgnoreCase, "Foo" and "FOO" count as the same key.
               _PlugIns = New Dictionary(Of String, WeltavelWebPlugIn)(StringComparer.OrdinalIgnoreCase)
               _Templates = New List(Of WeltavelWebTemplate)

               Dim DirInfo As New System.IO.DirectoryInfo(PlugInsPath)

               ' GetFiles with only a pattern searches just this folder, not its subfolders.
               Dim dllList As IO.FileInfo() = DirInfo.GetFiles("*.dll")

               For Each DasFile As IO.FileInfo In dllList
                   ' Holds the name of the last type inspected, so the generic error below can say
                   ' which type was being handled.
                   Dim strCurrentModule As String = ""
                   Try

                       Dim DasAssembly As System.Reflection.Assembly
                       DasAssembly = Reflection.Assembly.LoadFrom(DasFile.FullName)

                       For Each dasModule As System.Reflection.Module In DasAssembly.GetModules()

                           ' GetTypes throws ReflectionTypeLoadException when some types in the
                           ' DLL cannot be loaded; that case has its own error code.
                           For Each DasType As System.Type In dasModule.GetTypes

                               strCurrentModule = DasType.Name

                               ' IsSubclassOf is false for WeltavelWebPlugIn itself, so only
                               ' derived, non-abstract classes get instantiated.
                               If DasType.IsSubclassOf(GetType(WeltavelWebPlugIn)) Then
                                   If Not DasType.IsAbstract Then
                                       ' CreateInstance runs the type's public parameterless
                                       ' constructor; a type without one throws, and that lands in
                                       ' the generic catch.
                                       Dim objPlugIn As Object = DasType.InvokeMember("New", Reflection.BindingFlags.Public Or Reflection.BindingFlags.CreateInstance Or Reflection.BindingFlags.Instance, Nothing, DasType, Nothing)
                                       Dim module1 As WeltavelWebPlugIn = DirectCast(objPlugIn, WeltavelWebPlugIn)
                                       ' Add throws on a duplicate Classname, including one that
                                       ' differs only in case, which aborts the whole load.
                                       _PlugIns.Add(module1.Classname, module1)
                                   End If
                               End If
                           Next

                       Next

                   Catch rzDlfEx As System.Reflection.ReflectionTypeLoadException
                       Return rzErr.AddError(WeltavelWebGuiError.CWG002(DasFile.FullName, rzDlfEx))

                   Catch ex As Exception
                       Return rzErr.AddError(WeltavelWebGuiError.CWG068(DasFile.FullName, strCurrentModule, ex))
                   End Try
               Next

               ' Picks up files in the same folder whose names start with TEMPLATE#; each is
               ' handed to WeltavelWebTemplate as a FileInfo.
               Dim DasTemplates As IO.FileInfo() = DirInfo.GetFiles("TEMPLATE#*")

               For Each DasTemplate As IO.FileInfo In DasTemplates
                   Templates.Add(New WeltavelWebTemplate(DasTemplate))
               Next


               Return 0
           Catch ex As Exception
               ' Covers failures outside the per-DLL handling, such as creating or listing the
               ' folder.
               Return rzErr.AddError(WeltavelError.CIM001(ex))
           End Try

       End Function


#End Region

#Region " Trigger Functions "

#Region " Call Plugin "

       ''' <summary>
       ''' Wraps the single object in a collection and reuses the multi-object overload, which has
       ''' its own catch.
       ''' </summary>
       Public Function CallPlugIn(rBrowserWindow As WebBrowserWindow, rzPlugIn As WeltavelWebPlugInObjectAction, rzWeltavelObject As WeltavelObject) As Integer

           Try
               Dim rzWeltavelObjects As New WeltavelObjects
               rzWeltavelObjects.Add(rzWeltavelObject)

               Return CallPlugIn(rBrowserWindow, rzPlugIn, rzWeltavelObjects)
           Catch ex As Exception
               Form_ErrorDisplay.DisplayModal(rBrowserWindow, WeltavelWebGuiError.CWG001(rzPlugIn, ex))
               ' 20 is the status every CallPlugIn overload uses for a plug-in that threw.
               Return 20
           End Try
       End Function

       Public Function CallPlugIn(rBrowserWindow As WebBrowserWindow, rzPlugIn As WeltavelWebPlugInObjectAction, rzWeltavelObjects As WeltavelObjects) As Integer

           Try
               Return rzPlugIn.Execute(rBrowserWindow, rzWeltavelObjects)
           Catch ex As Exception
               Form_ErrorDisplay.DisplayModal(rBrowserWindow, WeltavelWebGuiError.CWG001(rzPlugIn, ex))
               Return 20
           End Try
       End Function

       Public Function CallPlugIn(rBrowserWindow As WebBrowserWindow, rzPlugIn As WeltavelWebPlugInCustomAction, rzWeltavelObject As WeltavelObject) As Integer
           Try
               Return rzPlugIn.Execute(rBrowserWindow, rzWeltavelObject)
           Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(rBrowserWindow, WeltavelWebGuiError.CWG001(rzPlugIn, ex))
			Return 20
           End Try
       End Function

       Public Function CallPlugIn(rBrowserWindow As WebBrowserWindow, rzPlugIn As WeltavelWebPlugInStandard) As Integer
           Try
               Return rzPlugIn.Execute(rBrowserWindow)
           Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(rBrowserWindow, WeltavelWebGuiError.CWG001(rzPlugIn, ex))
			Return 20
           End Try
       End Function

       ''' <summary>
       ''' The window is used only to show errors. On an exception the caller gets
       ''' NotComplete_UseSimpleQuery instead of a possibly partial list.
       ''' </summary>
       Public Function CallPlugIn(rBrowserWindow As WebBrowserWindow, rzPlugIn As WeltavelWebPlugInValidLinkAddItemsListAllowed, rzCIObject As CIObject, rzTargetItemsValidTypeCriteria As ValidTypeCriteria, ByRef rzPotentialTargetItems_CIObjects As LiveObjects) As WeltavelWebPlugInValidLinkAddItemsListAllowed.PluginReturnStatus
           Try
               Return rzPlugIn.Execute(rzCIObject, rzTargetItemsValidTypeCriteria, rzPotentialTargetItems_CIObjects)
           Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(rBrowserWindow, WeltavelWebGuiError.CWG001(rzPlugIn, ex))
			Return WeltavelWebPlugInValidLinkAddItemsListAllowed.PluginReturnStatus.NotComplete_UseSimpleQuery
           End Try
       End Function

#End Region

	''' <summary>
	''' Runs each pre-create plug-in in the dictionary's enumeration order. The first status of
	''' GeneralCancel or higher is returned at once and the remaining plug-ins are skipped. An
	''' exception returns 20. If none cancels, the result is NotComplete.
	''' </summary>
	Public Function CallPluginPreCreate(rBrowserWindow As WebBrowserWindow, rzItemToCreate As CIObject, rzReason As ReasonInfo) As Integer
		For Each rzPlugin As WeltavelWebPlugIn In PlugIns.Values
			If TypeOf (rzPlugin) Is WeltavelWebPlugInPreCreate Then
				Dim intRetStatus As Integer = 0
				Try
					intRetStatus = CType(rzPlugin, WeltavelWebPlugInPreCreate).Execute(rBrowserWindow, rzItemToCreate, rzReason)
				Catch ex As Exception
					Form_ErrorDisplay.DisplayModal(rBrowserWindow, WeltavelWebGuiError.CWG001(rzPlugin, ex))
					Return 20
				End Try

				' Any status below GeneralCancel lets the scan go on to the next plug-in.
				If intRetStatus >= ReturnStatus.GeneralCancel Then
					'------------------------
					' Aborting The Attempted Save
					Return intRetStatus
				End If
			End If
		Next

		Return ReturnStatus.NotComplete
	End Function

	''' <summary>
	''' Return values are not checked, so post-create plug-ins cannot cancel. An exception shows the
	''' error and skips the remaining plug-ins.
	''' </summary>
	Public Sub CallPluginPostCreate(rBrowserWindow As WebBrowserWindow, rzCreatedItem As CIObject)
		For Each rzPlugin As WeltavelWebPlugIn In PlugIns.Values
			If TypeOf (rzPlugin) Is WeltavelWebPlugInPostCreate Then
				Try
					CType(rzPlugin, WeltavelWebPlugInPostCreate).Execute(rBrowserWindow, rzCreatedItem)
				Catch ex As Exception
					Form_ErrorDisplay.DisplayModal(rBrowserWindow, WeltavelWebGuiError.CWG001(rzPlugin, ex))
					Return
				End Try
			End If
		Next
	End Sub

	''' <summary>
	''' Same cancel rule as CallPluginPreCreate: the first status at or above GeneralCancel wins,
	''' and an exception returns 20.
	''' </summary>
	Public Function CallPluginPreUpdate(rBrowserWindow As WebBrowserWindow, rzItemToUpdate As CIObject, rzReason As ReasonInfo) As Integer

		For Each rzPlugin As WeltavelWebPlugIn In PlugIns.Values
			If TypeOf (rzPlugin) Is WeltavelWebPlugInPreUpdate Then
				Dim intRetStatus As Integer = 0
				Try
					intRetStatus = CType(rzPlugin, WeltavelWebPlugInPreUpdate).Execute(rBrowserWindow, rzItemToUpdate, rzReason)
				Catch ex As Exception
					Form_ErrorDisplay.DisplayModal(rBrowserWindow, WeltavelWebGuiError.CWG001(rzPlugin, ex))
					Return 20
				End Try

				If intRetStatus >= ReturnStatus.GeneralCancel Then
					'------------------------
					' Aborting The Attempted Save
					Return intRetStatus
				End If
			End If
		Next

		Return ReturnStatus.NotComplete
	End Function

	''' <summary>
	''' Like CallPluginPostCreate: each matching plug-in runs until one throws.
	''' </summary>
	Public Sub CallPluginPostUpdate(rBrowserWindow As WebBrowserWindow, rzUpdatedItem As CIObject)
		For Each rzPlugin As WeltavelWebPlugIn In PlugIns.Values
			If TypeOf (rzPlugin) Is WeltavelWebPlugInPostUpdate Then
				Try
					CType(rzPlugin, WeltavelWebPlugInPostUpdate).Execute(rBrowserWindow, rzUpdatedItem)
				Catch ex As Exception
					Form_ErrorDisplay.DisplayModal(rBrowserWindow, WeltavelWebGuiError.CWG001(rzPlugin, ex))
					Return
				End Try
			End If
		Next
	End Sub

	''' <summary>
	''' Works on an item ID, not an object. A thrown exception gives 8 here instead of 20.
	''' </summary>
	Public Function CallPluginPreDelete(rBrowserWindow As WebBrowserWindow, rstrItemID As String, rzReason As ReasonInfo) As Integer
		For Each rzPlugin As WeltavelWebPlugIn In PlugIns.Values
			If TypeOf (rzPlugin) Is WeltavelWebPlugInPreDelete Then
				Dim intRetStatus As Integer = 0
				Try
					intRetStatus = CType(rzPlugin, WeltavelWebPlugInPreDelete).Execute(rBrowserWindow, rstrItemID, rzReason)
				Catch ex As Exception
					Form_ErrorDisplay.DisplayModal(rBrowserWindow, WeltavelWebGuiError.CWG001(rzPlugin, ex))
					Return 8
				End Try

				' A status of GeneralCancel or higher ends the scan and is passed to the caller.
				If intRetStatus >= ReturnStatus.GeneralCancel Then
					'------------------------
					' Aborting The Attempted Delete
					Return intRetStatus
				End If
			End If
		Next

		Return ReturnStatus.NotComplete
	End Function

	''' <summary>
	''' Runs each post-delete plug-in for the ID; the first exception shows an error and stops the
	''' loop.
	''' </summary>
	Public Sub CallPluginPostDelete(rBrowserWindow As WebBrowserWindow, rstrItemID As String)
		For Each rzPlugin As WeltavelWebPlugIn In PlugIns.Values
			If TypeOf (rzPlugin) Is WeltavelWebPlugInPostDelete Then
				Try
					CType(rzPlugin, WeltavelWebPlugInPostDelete).Execute(rBrowserWindow, rstrItemID)
				Catch ex As Exception
					Form_ErrorDisplay.DisplayModal(rBrowserWindow, WeltavelWebGuiError.CWG001(rzPlugin, ex))
					Return
				End Try
			End If
		Next
	End Sub

#End Region

End Class
