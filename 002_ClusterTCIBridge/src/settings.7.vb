' Saves the settings form's filter and colour choices. The continent, mode and band checkboxes are
' each turned into a comma-separated list and written under the TCI section of the INI file named
' by Form1.inifile. The frequency-colour grid is checked first by ValidateFreqColorGrid, and only
' if every row is complete is it written to colorconfig.xml in the application's startup folder.
Imports System.Drawing
Imports System.Linq
Imports System.Net.Http
Imports System.Text
Imports System.Windows.Forms
Imports System.Xml
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

Partial Public Class settings
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Checked boxes are added in the fixed order EU, NA, SA, AS, OC, AF. For example, ticking AS
    ''' and EU stores "EU,AS". With nothing ticked, an empty string is written, so the key holds no
    ''' continents.
    ''' </summary>
    Public Sub SaveDisabledSpotterContinents()

        Dim disabledSpotterContinents As New List(Of String)

        If cbDisSpotterEU.Checked Then disabledSpotterContinents.Add("EU")
        If cbDisSpotterNA.Checked Then disabledSpotterContinents.Add("NA")
        If cbDisSpotterSA.Checked Then disabledSpotterContinents.Add("SA")
        If cbDisSpotterAS.Checked Then disabledSpotterContinents.Add("AS")
        If cbDisSpotterOC.Checked Then disabledSpotterContinents.Add("OC")
        If cbDisSpotterAF.Checked Then disabledSpotterContinents.Add("AF")

        Dim disabledSpotterContinentsString As String = String.Join(",", disabledSpotterContinents)
        helper.INI_WriteValueToFile("TCI", "DisabledSpotterContinents", disabledSpotterContinentsString, Form1.inifile)

    End Sub

    ''' <summary>
    ''' Works like SaveDisabledSpotterContinents but reads the DX checkboxes and writes the
    ''' DisabledDXContinents key.
    ''' </summary>
    Public Sub SaveDisabledDXContinents()

        Dim disabledDXContinents As New List(Of String)

        If cbDisDXEU.Checked Then disabledDXContinents.Add("EU")
        If cbDisDXNA.Checked Then disabledDXContinents.Add("NA")
        If cbDisDXSA.Checked Then disabledDXContinents.Add("SA")
        If cbDisDXAS.Checked Then disabledDXContinents.Add("AS")
        If cbDisDXOC.Checked Then disabledDXContinents.Add("OC")
        If cbDisDXAF.Checked Then disabledDXContinents.Add("AF")

        Dim disabledDXContinentsString As String = String.Join(",", disabledDXContinents)
        helper.INI_WriteValueToFile("TCI", "DisabledDXContinents", disabledDXContinentsString, Form1.inifile)

    End Sub

    Private Sub SaveDisabledModesAndBands()

        Dim disabledModes As New List(Of String)

        ' Durch alle Controls im Mode-Panel iterieren
        For Each ctrl As Control In CheckBoxPanelModes.Controls
            ' The panel may hold controls other than checkboxes, and those are skipped. Each
            ' checkbox's visible Text is what gets stored, so renaming a label changes the saved
            ' value.
            If TypeOf ctrl Is CheckBox Then
                Dim chk As CheckBox = CType(ctrl, CheckBox)
                If chk.Checked Then
                    disabledModes.Add(chk.Text)
                End If
            End If
        Next

        ' In ini-Datei speichern
        Dim disabledModesString As String = String.Join(",", disabledModes)
        helper.INI_WriteValueToFile("TCI", "DisabledModes", disabledModesString, Form1.inifile)

        ' Gleiches für Bands
        Dim disabledBands As New List(Of String)

        ' Values are listed in the order of the panel's Controls collection, not sorted.
        For Each ctrl As Control In CheckBoxPanelBands.Controls
            If TypeOf ctrl Is CheckBox Then
                Dim chk As CheckBox = CType(ctrl, CheckBox)
                If chk.Checked Then
                    disabledBands.Add(chk.Text)
                End If
            End If
        Next

        Dim disabledBandsString As String = String.Join(",", disabledBands)
        helper.INI_WriteValueToFile("TCI", "DisabledBands", disabledBandsString, Form1.inifile)

    End Sub

    ''' <summary>
    ''' Every real row is checked before anything is reported, so the user sees all problems in one
    ''' warning instead of one at a time. Only cells whose value is Nothing count as missing; an
    ''' empty string passes.
    ''' </summary>
    Private Function ValidateFreqColorGrid() As Boolean

        Dim errors As New List(Of String)

        For Each row As DataGridViewRow In DataGridViewFreqColor.Rows
            If row.IsNewRow Then Continue For

            ' The row number is made 1-based for the message, so the first grid row is reported as
            ' Row 1.
            Dim idx = row.Index + 1

            If row.Cells("FreqFrom").Value Is Nothing Then
                errors.Add($"Row {idx}: Freq from missing")
            End If

            If row.Cells("FreqTo").Value Is Nothing Then
                errors.Add($"Row {idx}: Freq to missing")
            End If

            If row.Cells("ColorValue").Value Is Nothing Then
                errors.Add($"Row {idx}: Backgroundcolor missing")
            End If

            If row.Cells("TextColorValue").Value Is Nothing Then
                errors.Add($"Row {idx}: Textcolor missing")
            End If

        Next

        If errors.Count > 0 Then
            MessageBox.Show(String.Join(Environment.NewLine, errors),
                        "Please check Freq Color Table",
                        MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If

        Return True

    End Function

    Private Sub SaveDataGridViewBandModeColorToXml()

        ' When validation fails, the method returns before the file is opened, so the existing
        ' colorconfig.xml is left unchanged.
        If Not ValidateFreqColorGrid() Then
            Exit Sub
        End If

        ' Pfad zur XML-Datei (im selben Ordner wie .exe)
        Dim filePath = IO.Path.Combine(Application.StartupPath, "colorconfig.xml")

        ' The writer creates or overwrites the file in UTF-8. The Using block closes it even if
        ' writing throws.
        Using writer As New XmlTextWriter(filePath, System.Text.Encoding.UTF8)
            writer.Formatting = Formatting.Indented
            writer.Indentation = 4

            writer.WriteStartDocument()
            writer.WriteStartElement("Frequencies")

            For Each row As DataGridViewRow In DataGridViewFreqColor.Rows
                ' The grid's placeholder row for new entries is skipped here, just as it is during
                ' validation.
                If row.IsNewRow Then Continue For

                writer.WriteStartElement("Frequency")
                WriteSafe(writer, "FreqFrom", row.Cells("FreqFrom").Value)
                WriteSafe(writer, "FreqTo", row.Cells("FreqTo").Value)
                WriteSafe(writer, "ColorValue", row.Cells("ColorValue").Value)
                WriteSafe(writer, "TextColorValue", row.Cells("TextColorValue").Value)
                writer.WriteEndElement() ' Frequency
            Next

            writer.WriteEndElement() ' Frequencies
            writer.WriteEndDocument()
        End Using
    End Sub

    ''' <summary>
    ''' Turns a null cell value into an empty element instead of calling ToString on Nothing, so
    ''' every Frequency element always has all four child elements.
    ''' </summary>
    Private Sub WriteSafe(writer As XmlTextWriter, elementName As String, value As Object)
        If value Is Nothing Then
            writer.WriteElementString(elementName, "")
        Else
            writer.WriteElementString(elementName, value.ToString())
        End If
    End Sub
End Class
