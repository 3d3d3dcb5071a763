''' <summary>
''' Holds application-wide shared state for the map and spot display. QsoData is a single QSOStore
''' instance. MapStyles is a fixed list of nine map backgrounds, each built from a key, a display
''' name and an embedded resource image. Each style also sets a default greyline colour, a greyline
''' alpha and a circle colour. In every entry the alpha value repeats the alpha channel of the
''' greyline colour; for example, 200 goes with FromArgb(200, 20, 20, 40). Because this is a module,
''' its members are shared and are created once, on first access.
''' </summary>
Public Module Globals

    ' ===============================
    '  QSO-Daten Lebensdauer
    ' ===============================

    Public QsoData As New QSOStore ' Speicher für Kartenmarker

    ' ===============================
    '  Kartenlayer-Styles
    ' ===============================
    Public ReadOnly MapStyles As New List(Of MapStyleDef) From {
        New MapStyleDef("map_marble", "Marble", My.Resources.map_marble) With {
           .DefaultGreylineColor = System.Drawing.Color.FromArgb(200, 20, 20, 40),
           .DefaultGreylineAlpha = 200,
           .DefaultCircleColor = System.Drawing.Color.Yellow
        },
        New MapStyleDef("map_topo", "Topo", My.Resources.map_topo) With {
           .DefaultGreylineColor = System.Drawing.Color.FromArgb(128, 61, 59, 92),
           .DefaultGreylineAlpha = 128,
           .DefaultCircleColor = System.Drawing.Color.DarkSlateGray
        },
        New MapStyleDef("map_topogrid", "Topo with Grid", My.Resources.map_topogrid) With {
            .DefaultGreylineColor = System.Drawing.Color.FromArgb(128, 61, 59, 92),
            .DefaultGreylineAlpha = 128,
            .DefaultCircleColor = System.Drawing.Color.Silver
        },
        New MapStyleDef("map_topodark", "Topo Dark", My.Resources.map_topodark) With {
           .DefaultGreylineColor = System.Drawing.Color.FromArgb(160, 0, 0, 0),
           .DefaultGreylineAlpha = 160,
           .DefaultCircleColor = System.Drawing.Color.Yellow
        },
        New MapStyleDef("map_darkblue", "Dark Blue", My.Resources.map_darkblue) With {
           .DefaultGreylineColor = System.Drawing.Color.FromArgb(128, 0, 0, 0),
           .DefaultGreylineAlpha = 128,
           .DefaultCircleColor = System.Drawing.Color.Yellow
        },
        New MapStyleDef("map_political", "Political", My.Resources.map_political) With {
           .DefaultGreylineColor = System.Drawing.Color.FromArgb(128, 61, 59, 92),
           .DefaultGreylineAlpha = 128,
           .DefaultCircleColor = System.Drawing.Color.DarkSlateBlue
        },
        New MapStyleDef("map_bwdark", "B/W", My.Resources.map_bwdark) With {
           .DefaultGreylineColor = System.Drawing.Color.FromArgb(200, 20, 20, 20),
           .DefaultGreylineAlpha = 200,
           .DefaultCircleColor = System.Drawing.Color.Silver
        },
        New MapStyleDef("map_nasamarble", "NASA Marble", My.Resources.map_nasamarble) With {
           .DefaultGreylineColor = System.Drawing.Color.FromArgb(200, 20, 20, 40),
           .DefaultGreylineAlpha = 200,
           .DefaultCircleColor = System.Drawing.Color.CornflowerBlue
        },
        New MapStyleDef("map_nasalight", "NASA Light", My.Resources.map_nasalight) With {
           .DefaultGreylineColor = System.Drawing.Color.FromArgb(128, 61, 59, 92),
           .DefaultGreylineAlpha = 128,
           .DefaultCircleColor = System.Drawing.Color.DarkGray
        }
    }

    ''' <summary>
    ''' Starts empty and is never filled here. Reading a missing key through the indexer throws
    ''' KeyNotFoundException, so callers need TryGetValue or ContainsKey first.
    ''' </summary>
    Public MapStyleConfigs As New Dictionary(Of String, MapStyleConfig)

    ''' <summary>
    ''' Has no initializer, so it stays 0 until something assigns it.
    ''' </summary>
    Public MapMaxSpotCount As Integer

End Module
