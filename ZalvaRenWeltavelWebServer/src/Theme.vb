Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp

''' <summary>Module containing common code for working with the UI theme.</summary>
Public Module Theme

	''' <summary>
	''' Specific elements within the UI which need to be themeable.
	''' </summary>
	Public Enum ThemeElement
	  NavbarBackgound
	  [Error]
	  Alert
	  Link
	  UnsavedItem
	  Label
	  NewAction
	  SavedItem
	  MainText
	  SectionTitle
	  FormLabel
	  TableText
	  LightBackground
	  TabHeader
	  AlternateHeader
	End Enum

	''' <summary>
	''' Values a Weltavel theme (ie element colours) for Weltavel WebServer.
	''' </summary>
	''' <param name="rElement">Element for which to get colour.</param>
	''' <returns></returns>
	Public Function GetThemeColor(rElement As ThemeElement) As System.Drawing.Color

	  ' Every ThemeElement needs a Case here. A value with no Case falls out of the Select, and
	  ' the function returns the default Color.
	  Select Case rElement
		Case ThemeElement.NavbarBackgound
		  Return System.Drawing.Color.FromArgb(64, 64, 64)
		' These four elements share one colour, so changing this value recolours all of them. Give
		' an element its own Case to change it alone.
		Case ThemeElement.Error, ThemeElement.Alert, ThemeElement.Link, ThemeElement.UnsavedItem
		  Return System.Drawing.Color.FromArgb(229, 88, 76)
		Case ThemeElement.Label, ThemeElement.NewAction, ThemeElement.SavedItem
		  Return System.Drawing.Color.FromArgb(90, 189, 180)
		Case ThemeElement.MainText, ThemeElement.SectionTitle, ThemeElement.FormLabel, ThemeElement.TableText
		  Return System.Drawing.Color.FromArgb(102, 102, 102)
		Case ThemeElement.LightBackground
		  Return System.Drawing.Color.FromArgb(240, 240, 240)
		Case ThemeElement.TabHeader
		  Return System.Drawing.Color.FromArgb(238, 226, 223)
		Case ThemeElement.AlternateHeader
		  Return System.Drawing.Color.FromArgb(241, 157, 124)
	  End Select

	End Function

	''' <summary>
	''' Pre-defined UI elements for Weltavel WebServer.
	''' </summary>
	Public Enum DesignElement
	  GridRow
	  GridRowWithIcon
	  GridRowHeader
	  Toolbar
	End Enum

	''' <summary>
	''' Gets a specific design element height. Recommended to use these instead of fixed heights as it allows tweaking of designs without duplicating theme-specific values across code.
	''' </summary>
	''' <param name="rElement"></param>
	''' <returns></returns>
	Public Function GetDesignElementHeight(rElement As DesignElement) As Integer

	  ' As with colours, a DesignElement without a Case returns 0. GridRowWithIcon is 4 taller
	  ' than GridRow, and GridRowHeader matches GridRow.
	  Select Case rElement
		Case DesignElement.GridRow
		  Return 24
		Case DesignElement.GridRowWithIcon
		  Return 28
		Case DesignElement.GridRowHeader
		  Return 24
		Case DesignElement.Toolbar
		  Return 36
	  End Select

	End Function

End Module
