' Supplies PowerPoint's custom ribbon XML through IRibbonExtensibility and forwards button
' callbacks to the add-in. GetCustomUI picks one of two embedded ribbon XML resources from a flag
' read from the database. It then adjusts the markup for PowerPoint's major version and swaps two
' button captions for translated text from TopMessageV2. Ribbon_Load keeps the IRibbonUI that
' Office hands over, and OnBtAction passes the clicked control to ThisAddIn.OnAction.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Core
Imports System.IO
Imports System.Reflection
Imports Miridor.Common.Library

<ComVisible(True)>
Public Class MiridorRibbon
    Implements IRibbonExtensibility

    Private ribbon As Microsoft.Office.Core.IRibbonUI
    
    #Region "IRibbonExtensibility Membres"

    Public Function GetCustomUI(ByVal ribbonID As String) As String Implements IRibbonExtensibility.GetCustomUI
        ' With no database (empty connection string or unreachable server) the lookup is skipped
        ' and newGed keeps whatever value it already had; otherwise the stored flag defaults to
        ' False.
        If Not IsNothing(Common.Db) Then
            Globals.ThisAddIn.newGed = CabinetParamHelper.GetParam(Of Boolean)(Common.Db, "Intradoc", "Ged", False)
        End If

        Dim appVersion As String
        Dim appVersionNumber As Integer
        Dim result As String = GetResourceText("Miridor.Addins.PowerPoint.MiridorRibbon.xml")

        ' The alternative markup replaces the default only when the flag reads as "True".
        If Globals.ThisAddIn.newGed = "True" Then
            result = GetResourceText("Miridor.Addins.PowerPoint.MiridorRibbon_Ged.xml")
        End If
        'Add a switch to modify the ribbon with the version of PowerPoint
        appVersion = Globals.ThisAddIn.Application.Version
        ' A version string such as "16.0" gives major version 16. Versions other than 12, 15 and
        ' 16 leave the markup as loaded.
        appVersionNumber = Convert.ToInt32(appVersion.Split("."c)(0))
        Select Case appVersionNumber
            Case 12
                result = result.Replace("2009/07", "2006/01")
            Case 15, 16
                result = result.Replace("Miridor 2014", "MIRIDOR")
        End Select

        ' The default passed is empty, so if the lookup fails, for example because Common.Db is
        ' Nothing, the caption is replaced with an empty string.
        result = result.Replace("Sauver dans Intradoc", CommonInfoPowerPoint.TopMessageV2(Common.Db, "Ribbon", "Save", "Save", Common.Lg, "", "TopPortal"))
        result = result.Replace("Ouvrir à partir d'Intradoc", CommonInfoPowerPoint.TopMessageV2(Common.Db, "Ribbon", "Open", "Open", Common.Lg, "", "TopPortal"))


        Return result
    End Function

    #End Region

    Public Sub OnBtAction(ByVal control As Microsoft.Office.Core.IRibbonControl)
        Globals.ThisAddIn.OnAction(control)
    End Sub

    Public Sub Ribbon_Load(ByVal ribbonUI As Microsoft.Office.Core.IRibbonUI)
        Me.ribbon = ribbonUI
    End Sub
    
    #Region "Assistants"

    ''' <summary>
    ''' Matches the name against the assembly's manifest resources ignoring case, and returns
    ''' Nothing when no resource matches.
    ''' </summary>
    Private Shared Function GetResourceText(ByVal resourceName As String) As String
        Dim asm As Assembly = Assembly.GetExecutingAssembly()
        Dim resourceNames() As String = asm.GetManifestResourceNames()
        Dim i As Integer
        For i = 0 To resourceNames.Length - 1
            If String.Compare(resourceName, resourceNames(i), StringComparison.OrdinalIgnoreCase) = 0 Then
                Using resourceReader As StreamReader = New StreamReader(asm.GetManifestResourceStream(resourceNames(i)))
                    If resourceReader IsNot Nothing Then
                        Return resourceReader.ReadToEnd()
                    End If
                End Using
            End If
        Next i
        Return Nothing
    End Function
    
    #End Region


End Class
