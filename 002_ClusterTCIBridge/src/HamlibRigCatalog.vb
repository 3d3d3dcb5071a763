''' <summary>
''' Kompakter Katalog der von Hamlib unterstuetzten Radios.
''' </summary>
Public NotInheritable Class HamlibRigCatalog

    ''' <summary>
    ''' ReadOnly fixes only the reference. The list contents stay mutable and are shared by every
    ''' caller.
    ''' </summary>
    Private Shared ReadOnly rigs As List(Of HamlibRigInfo)

    ''' <summary>
    ''' Runs once, before the first member of the class is used. The runtime runs a type initializer
    ''' only once even under concurrent first access, so the list is fully built before any lookup
    ''' sees it.
    ''' </summary>
    Shared Sub New()
        ' Entry order matters: GetAll and FindByName return entries in this order, and GetByModel
        ' takes the first match. Entries are grouped by manufacturer in case-insensitive
        ' alphabetical order, not by model number. Only entries that set PortTypeHint take part in
        ' endpoint checks, and the recognised values are "network", "udp_network" and "device".
        ' Some entries have an empty Name, so any text built from Name alone must cope with that.
        rigs = New List(Of HamlibRigInfo) From {
            New HamlibRigInfo With {.Model = 29001, .Manufacturer = "ADAT www.adat.ch", .Name = "ADT-200A"},
            New HamlibRigInfo With {.Model = 25016, .Manufacturer = "AE9RB", .Name = "Si570 Peaberry V1"},
            New HamlibRigInfo With {.Model = 25017, .Manufacturer = "AE9RB", .Name = "Si570 Peaberry V2"},
            New HamlibRigInfo With {.Model = 9, .Manufacturer = "Airspy", .Name = "SDR#/gpredict"},
            New HamlibRigInfo With {.Model = 17001, .Manufacturer = "Alinco", .Name = "DX-77"},
            New HamlibRigInfo With {.Model = 17002, .Manufacturer = "Alinco", .Name = "DX-SR8"},
            New HamlibRigInfo With {.Model = 25006, .Manufacturer = "AmQRP", .Name = "DDS-60"},
            New HamlibRigInfo With {.Model = 25013, .Manufacturer = "AMSAT-UK", .Name = "FUNcube Dongle"},
            New HamlibRigInfo With {.Model = 25018, .Manufacturer = "AMSAT-UK", .Name = "FUNcube Dongle Pro+"},
            New HamlibRigInfo With {.Model = 37001, .Manufacturer = "AnyTone", .Name = "D578A"},
            New HamlibRigInfo With {.Model = 5008, .Manufacturer = "AOR", .Name = "AR2700"},
            New HamlibRigInfo With {.Model = 5006, .Manufacturer = "AOR", .Name = "AR3000A"},
            New HamlibRigInfo With {.Model = 5005, .Manufacturer = "AOR", .Name = "AR3030"},
            New HamlibRigInfo With {.Model = 5004, .Manufacturer = "AOR", .Name = "AR5000"},
            New HamlibRigInfo With {.Model = 5014, .Manufacturer = "AOR", .Name = "AR5000A"},
            New HamlibRigInfo With {.Model = 5003, .Manufacturer = "AOR", .Name = "AR7030"},
            New HamlibRigInfo With {.Model = 5015, .Manufacturer = "AOR", .Name = "AR7030 Plus"},
            New HamlibRigInfo With {.Model = 5002, .Manufacturer = "AOR", .Name = "AR8000"},
            New HamlibRigInfo With {.Model = 5001, .Manufacturer = "AOR", .Name = "AR8200"},
            New HamlibRigInfo With {.Model = 5013, .Manufacturer = "AOR", .Name = "AR8600"},
            New HamlibRigInfo With {.Model = 5016, .Manufacturer = "AOR", .Name = "SR2200"},
            New HamlibRigInfo With {.Model = 32001, .Manufacturer = "Barrett", .Name = "2050"},
            New HamlibRigInfo With {.Model = 32003, .Manufacturer = "Barrett", .Name = "4050"},
            New HamlibRigInfo With {.Model = 32002, .Manufacturer = "Barrett", .Name = "950"},
            New HamlibRigInfo With {.Model = 2053, .Manufacturer = "BG2FX", .Name = "FX4/C/CR/L"},
            New HamlibRigInfo With {.Model = 34003, .Manufacturer = "CODAN", .Name = "2110"},
            New HamlibRigInfo With {.Model = 34001, .Manufacturer = "CODAN", .Name = "Envoy"},
            New HamlibRigInfo With {.Model = 34002, .Manufacturer = "CODAN", .Name = "NGT"},
            New HamlibRigInfo With {.Model = 25003, .Manufacturer = "Coding Technologies", .Name = "Digital World Traveller"},
            New HamlibRigInfo With {.Model = 39001, .Manufacturer = "Commradio", .Name = "CTX-10"},
            New HamlibRigInfo With {.Model = 2055, .Manufacturer = "DL2MAN", .Name = "(tr)uSDX"},
            New HamlibRigInfo With {.Model = 31002, .Manufacturer = "Dorji", .Name = "DRA818U"},
            New HamlibRigInfo With {.Model = 31001, .Manufacturer = "Dorji", .Name = "DRA818V"},
            New HamlibRigInfo With {.Model = 9002, .Manufacturer = "Drake", .Name = "R-8A"},
            New HamlibRigInfo With {.Model = 9003, .Manufacturer = "Drake", .Name = "R-8B"},
            New HamlibRigInfo With {.Model = 23003, .Manufacturer = "DTTS Microwave Society", .Name = "DttSP IPC", .PortTypeHint = "device"},
            New HamlibRigInfo With {.Model = 23004, .Manufacturer = "DTTS Microwave Society", .Name = "DttSP UDP", .PortTypeHint = "udp_network"},
            New HamlibRigInfo With {.Model = 33001, .Manufacturer = "ELAD", .Name = "FDM-DUO"},
            New HamlibRigInfo With {.Model = 2021, .Manufacturer = "Elecraft", .Name = "K2"},
            New HamlibRigInfo With {.Model = 2029, .Manufacturer = "Elecraft", .Name = "K3"},
            New HamlibRigInfo With {.Model = 2043, .Manufacturer = "Elecraft", .Name = "K3S"},
            New HamlibRigInfo With {.Model = 2047, .Manufacturer = "Elecraft", .Name = "K4"},
            New HamlibRigInfo With {.Model = 2044, .Manufacturer = "Elecraft", .Name = "KX2"},
            New HamlibRigInfo With {.Model = 2045, .Manufacturer = "Elecraft", .Name = "KX3"},
            New HamlibRigInfo With {.Model = 2038, .Manufacturer = "Elecraft", .Name = "XG3"},
            New HamlibRigInfo With {.Model = 25001, .Manufacturer = "Elektor", .Name = "Elektor 3/04"},
            New HamlibRigInfo With {.Model = 25007, .Manufacturer = "Elektor", .Name = "Elektor SDR-USB"},
            New HamlibRigInfo With {.Model = 25012, .Manufacturer = "FiFi", .Name = "FiFi-SDR"},
            New HamlibRigInfo With {.Model = 2036, .Manufacturer = "FlexRadio", .Name = "6xxx", .PortTypeHint = "network"},
            New HamlibRigInfo With {.Model = 23001, .Manufacturer = "FlexRadio", .Name = "SDR-1000"},
            New HamlibRigInfo With {.Model = 23005, .Manufacturer = "FlexRadio", .Name = "SmartSDR Slice A", .PortTypeHint = "network"},
            New HamlibRigInfo With {.Model = 23006, .Manufacturer = "FlexRadio", .Name = "SmartSDR Slice B", .PortTypeHint = "network"},
            New HamlibRigInfo With {.Model = 23007, .Manufacturer = "FlexRadio", .Name = "SmartSDR Slice C", .PortTypeHint = "network"},
            New HamlibRigInfo With {.Model = 23008, .Manufacturer = "FlexRadio", .Name = "SmartSDR Slice D", .PortTypeHint = "network"},
            New HamlibRigInfo With {.Model = 23009, .Manufacturer = "FlexRadio", .Name = "SmartSDR Slice E", .PortTypeHint = "network"},
            New HamlibRigInfo With {.Model = 23010, .Manufacturer = "FlexRadio", .Name = "SmartSDR Slice F", .PortTypeHint = "network"},
            New HamlibRigInfo With {.Model = 23011, .Manufacturer = "FlexRadio", .Name = "SmartSDR Slice G", .PortTypeHint = "network"},
            New HamlibRigInfo With {.Model = 23012, .Manufacturer = "FlexRadio", .Name = "SmartSDR Slice H", .PortTypeHint = "network"},
            New HamlibRigInfo With {.Model = 2048, .Manufacturer = "FlexRadio/Apache", .Name = "PowerSDR"},
            New HamlibRigInfo With {.Model = 4, .Manufacturer = "FLRig", .Name = "", .PortTypeHint = "network"},
            New HamlibRigInfo With {.Model = 25015, .Manufacturer = "Funkamateur", .Name = "FA-SDR"},
            New HamlibRigInfo With {.Model = 35001, .Manufacturer = "GOMSPACE", .Name = "GS100"},
            New HamlibRigInfo With {.Model = 1052, .Manufacturer = "Guohe", .Name = "PMR-171"},
            New HamlibRigInfo With {.Model = 1051, .Manufacturer = "Guohe", .Name = "Q900"},
            New HamlibRigInfo With {.Model = 1, .Manufacturer = "Hamlib", .Name = "Dummy"},
            New HamlibRigInfo With {.Model = 6, .Manufacturer = "Hamlib", .Name = "Dummy No VFO"},
            New HamlibRigInfo With {.Model = 2, .Manufacturer = "Hamlib", .Name = "NET rigctl", .PortTypeHint = "network"},
            New HamlibRigInfo With {.Model = 2046, .Manufacturer = "Hilberling", .Name = "PT-8000A"},
            New HamlibRigInfo With {.Model = 25019, .Manufacturer = "HobbyPCB", .Name = "RS-HFIQ"},
            New HamlibRigInfo With {.Model = 3054, .Manufacturer = "Icom", .Name = "IC ID-1"},
            New HamlibRigInfo With {.Model = 3002, .Manufacturer = "Icom", .Name = "IC-1275"},
            New HamlibRigInfo With {.Model = 3003, .Manufacturer = "Icom", .Name = "IC-271"},
            New HamlibRigInfo With {.Model = 3072, .Manufacturer = "Icom", .Name = "IC-2730"},
            New HamlibRigInfo With {.Model = 3004, .Manufacturer = "Icom", .Name = "IC-275"},
            New HamlibRigInfo With {.Model = 3005, .Manufacturer = "Icom", .Name = "IC-375"},
            New HamlibRigInfo With {.Model = 3006, .Manufacturer = "Icom", .Name = "IC-471"},
            New HamlibRigInfo With {.Model = 3007, .Manufacturer = "Icom", .Name = "IC-475"},
            New HamlibRigInfo With {.Model = 3008, .Manufacturer = "Icom", .Name = "IC-575"},
            New HamlibRigInfo With {.Model = 3060, .Manufacturer = "Icom", .Name = "IC-7000"},
            New HamlibRigInfo With {.Model = 3055, .Manufacturer = "Icom", .Name = "IC-703"},
            New HamlibRigInfo With {.Model = 3085, .Manufacturer = "Icom", .Name = "IC-705"},
            New HamlibRigInfo With {.Model = 3009, .Manufacturer = "Icom", .Name = "IC-706"},
            New HamlibRigInfo With {.Model = 3010, .Manufacturer = "Icom", .Name = "IC-706MkII"},
            New HamlibRigInfo With {.Model = 3011, .Manufacturer = "Icom", .Name = "IC-706MkIIG"},
            New HamlibRigInfo With {.Model = 3012, .Manufacturer = "Icom", .Name = "IC-707"},
            New HamlibRigInfo With {.Model = 3070, .Manufacturer = "Icom", .Name = "IC-7100"},
            New HamlibRigInfo With {.Model = 3013, .Manufacturer = "Icom", .Name = "IC-718"},
            New HamlibRigInfo With {.Model = 3061, .Manufacturer = "Icom", .Name = "IC-7200"},
            New HamlibRigInfo With {.Model = 3014, .Manufacturer = "Icom", .Name = "IC-725"},
            New HamlibRigInfo With {.Model = 3015, .Manufacturer = "Icom", .Name = "IC-726"},
            New HamlibRigInfo With {.Model = 3016, .Manufacturer = "Icom", .Name = "IC-728"},
            New HamlibRigInfo With {.Model = 3017, .Manufacturer = "Icom", .Name = "IC-729"},
            New HamlibRigInfo With {.Model = 3073, .Manufacturer = "Icom", .Name = "IC-7300"},
            New HamlibRigInfo With {.Model = 3019, .Manufacturer = "Icom", .Name = "IC-735"},
            New HamlibRigInfo With {.Model = 3020, .Manufacturer = "Icom", .Name = "IC-736"},
            New HamlibRigInfo With {.Model = 3021, .Manufacturer = "Icom", .Name = "IC-737"},
            New HamlibRigInfo With {.Model = 3022, .Manufacturer = "Icom", .Name = "IC-738"},
            New HamlibRigInfo With {.Model = 3067, .Manufacturer = "Icom", .Name = "IC-7410"},
            New HamlibRigInfo With {.Model = 3023, .Manufacturer = "Icom", .Name = "IC-746"},
            New HamlibRigInfo With {.Model = 3046, .Manufacturer = "Icom", .Name = "IC-746PRO"},
            New HamlibRigInfo With {.Model = 3024, .Manufacturer = "Icom", .Name = "IC-751"},
            New HamlibRigInfo With {.Model = 3026, .Manufacturer = "Icom", .Name = "IC-756"},
            New HamlibRigInfo With {.Model = 3027, .Manufacturer = "Icom", .Name = "IC-756PRO"},
            New HamlibRigInfo With {.Model = 3047, .Manufacturer = "Icom", .Name = "IC-756PROII"},
            New HamlibRigInfo With {.Model = 3057, .Manufacturer = "Icom", .Name = "IC-756PROIII"},
            New HamlibRigInfo With {.Model = 3063, .Manufacturer = "Icom", .Name = "IC-7600"},
            New HamlibRigInfo With {.Model = 3028, .Manufacturer = "Icom", .Name = "IC-761"},
            New HamlibRigInfo With {.Model = 3078, .Manufacturer = "Icom", .Name = "IC-7610"},
            New HamlibRigInfo With {.Model = 3029, .Manufacturer = "Icom", .Name = "IC-765"},
            New HamlibRigInfo With {.Model = 3062, .Manufacturer = "Icom", .Name = "IC-7700"},
            New HamlibRigInfo With {.Model = 3030, .Manufacturer = "Icom", .Name = "IC-775"},
            New HamlibRigInfo With {.Model = 3092, .Manufacturer = "Icom", .Name = "IC-7760"},
            New HamlibRigInfo With {.Model = 3045, .Manufacturer = "Icom", .Name = "IC-78"},
            New HamlibRigInfo With {.Model = 3056, .Manufacturer = "Icom", .Name = "IC-7800"},
            New HamlibRigInfo With {.Model = 3031, .Manufacturer = "Icom", .Name = "IC-781"},
            New HamlibRigInfo With {.Model = 3075, .Manufacturer = "Icom", .Name = "IC-7850/7851"},
            New HamlibRigInfo With {.Model = 3032, .Manufacturer = "Icom", .Name = "IC-820H"},
            New HamlibRigInfo With {.Model = 3034, .Manufacturer = "Icom", .Name = "IC-821H"},
            New HamlibRigInfo With {.Model = 3090, .Manufacturer = "Icom", .Name = "IC-905"},
            New HamlibRigInfo With {.Model = 3044, .Manufacturer = "Icom", .Name = "IC-910"},
            New HamlibRigInfo With {.Model = 3068, .Manufacturer = "Icom", .Name = "IC-9100"},
            New HamlibRigInfo With {.Model = 3065, .Manufacturer = "Icom", .Name = "IC-92D"},
            New HamlibRigInfo With {.Model = 3035, .Manufacturer = "Icom", .Name = "IC-970"},
            New HamlibRigInfo With {.Model = 3081, .Manufacturer = "Icom", .Name = "IC-9700"},
            New HamlibRigInfo With {.Model = 3086, .Manufacturer = "Icom", .Name = "IC-F8101"},
            New HamlibRigInfo With {.Model = 30001, .Manufacturer = "Icom", .Name = "IC-M700PRO"},
            New HamlibRigInfo With {.Model = 30003, .Manufacturer = "Icom", .Name = "IC-M710"},
            New HamlibRigInfo With {.Model = 30002, .Manufacturer = "Icom", .Name = "IC-M802"},
            New HamlibRigInfo With {.Model = 30004, .Manufacturer = "Icom", .Name = "IC-M803"},
            New HamlibRigInfo With {.Model = 4002, .Manufacturer = "Icom", .Name = "IC-PCR100"},
            New HamlibRigInfo With {.Model = 4001, .Manufacturer = "Icom", .Name = "IC-PCR1000"},
            New HamlibRigInfo With {.Model = 4003, .Manufacturer = "Icom", .Name = "IC-PCR1500"},
            New HamlibRigInfo With {.Model = 4004, .Manufacturer = "Icom", .Name = "IC-PCR2500"},
            New HamlibRigInfo With {.Model = 3036, .Manufacturer = "Icom", .Name = "IC-R10"},
            New HamlibRigInfo With {.Model = 3058, .Manufacturer = "Icom", .Name = "IC-R20"},
            New HamlibRigInfo With {.Model = 3080, .Manufacturer = "Icom", .Name = "IC-R30"},
            New HamlibRigInfo With {.Model = 3077, .Manufacturer = "Icom", .Name = "IC-R6"},
            New HamlibRigInfo With {.Model = 3040, .Manufacturer = "Icom", .Name = "IC-R7000"},
            New HamlibRigInfo With {.Model = 3037, .Manufacturer = "Icom", .Name = "IC-R71"},
            New HamlibRigInfo With {.Model = 3041, .Manufacturer = "Icom", .Name = "IC-R7100"},
            New HamlibRigInfo With {.Model = 3038, .Manufacturer = "Icom", .Name = "IC-R72"},
            New HamlibRigInfo With {.Model = 3039, .Manufacturer = "Icom", .Name = "IC-R75"},
            New HamlibRigInfo With {.Model = 3042, .Manufacturer = "Icom", .Name = "IC-R8500"},
            New HamlibRigInfo With {.Model = 3079, .Manufacturer = "Icom", .Name = "IC-R8600"},
            New HamlibRigInfo With {.Model = 3043, .Manufacturer = "Icom", .Name = "IC-R9000"},
            New HamlibRigInfo With {.Model = 3066, .Manufacturer = "Icom", .Name = "IC-R9500"},
            New HamlibRigInfo With {.Model = 3069, .Manufacturer = "Icom", .Name = "IC-RX7"},
            New HamlibRigInfo With {.Model = 3083, .Manufacturer = "Icom", .Name = "ID-31"},
            New HamlibRigInfo With {.Model = 3082, .Manufacturer = "Icom", .Name = "ID-4100"},
            New HamlibRigInfo With {.Model = 3084, .Manufacturer = "Icom", .Name = "ID-51"},
            New HamlibRigInfo With {.Model = 3071, .Manufacturer = "Icom", .Name = "ID-5100"},
            New HamlibRigInfo With {.Model = 6001, .Manufacturer = "JRC", .Name = "JST-145"},
            New HamlibRigInfo With {.Model = 6002, .Manufacturer = "JRC", .Name = "JST-245"},
            New HamlibRigInfo With {.Model = 6005, .Manufacturer = "JRC", .Name = "NRD-525"},
            New HamlibRigInfo With {.Model = 6006, .Manufacturer = "JRC", .Name = "NRD-535D"},
            New HamlibRigInfo With {.Model = 6007, .Manufacturer = "JRC", .Name = "NRD-545 DSP"},
            New HamlibRigInfo With {.Model = 18001, .Manufacturer = "Kachina", .Name = "505DSP"},
            New HamlibRigInfo With {.Model = 2015, .Manufacturer = "Kenwood", .Name = "R-5000"},
            New HamlibRigInfo With {.Model = 2033, .Manufacturer = "Kenwood", .Name = "TH-D72A"},
            New HamlibRigInfo With {.Model = 2042, .Manufacturer = "Kenwood", .Name = "TH-D74"},
            New HamlibRigInfo With {.Model = 2017, .Manufacturer = "Kenwood", .Name = "TH-D7A"},
            New HamlibRigInfo With {.Model = 2019, .Manufacturer = "Kenwood", .Name = "TH-F6A"},
            New HamlibRigInfo With {.Model = 2020, .Manufacturer = "Kenwood", .Name = "TH-F7E"},
            New HamlibRigInfo With {.Model = 2023, .Manufacturer = "Kenwood", .Name = "TH-G71"},
            New HamlibRigInfo With {.Model = 2026, .Manufacturer = "Kenwood", .Name = "TM-D700"},
            New HamlibRigInfo With {.Model = 2034, .Manufacturer = "Kenwood", .Name = "TM-D710(G)"},
            New HamlibRigInfo With {.Model = 2027, .Manufacturer = "Kenwood", .Name = "TM-V7"},
            New HamlibRigInfo With {.Model = 2035, .Manufacturer = "Kenwood", .Name = "TM-V71(A)"},
            New HamlibRigInfo With {.Model = 2030, .Manufacturer = "Kenwood", .Name = "TRC-80"},
            New HamlibRigInfo With {.Model = 2025, .Manufacturer = "Kenwood", .Name = "TS-140S"},
            New HamlibRigInfo With {.Model = 2014, .Manufacturer = "Kenwood", .Name = "TS-2000"},
            New HamlibRigInfo With {.Model = 2002, .Manufacturer = "Kenwood", .Name = "TS-440S"},
            New HamlibRigInfo With {.Model = 2003, .Manufacturer = "Kenwood", .Name = "TS-450S"},
            New HamlibRigInfo With {.Model = 2028, .Manufacturer = "Kenwood", .Name = "TS-480"},
            New HamlibRigInfo With {.Model = 2001, .Manufacturer = "Kenwood", .Name = "TS-50S"},
            New HamlibRigInfo With {.Model = 2004, .Manufacturer = "Kenwood", .Name = "TS-570D"},
            New HamlibRigInfo With {.Model = 2016, .Manufacturer = "Kenwood", .Name = "TS-570S"},
            New HamlibRigInfo With {.Model = 2031, .Manufacturer = "Kenwood", .Name = "TS-590S"},
            New HamlibRigInfo With {.Model = 2037, .Manufacturer = "Kenwood", .Name = "TS-590SG"},
            New HamlibRigInfo With {.Model = 2024, .Manufacturer = "Kenwood", .Name = "TS-680S"},
            New HamlibRigInfo With {.Model = 2005, .Manufacturer = "Kenwood", .Name = "TS-690S"},
            New HamlibRigInfo With {.Model = 2006, .Manufacturer = "Kenwood", .Name = "TS-711"},
            New HamlibRigInfo With {.Model = 2007, .Manufacturer = "Kenwood", .Name = "TS-790"},
            New HamlibRigInfo With {.Model = 2008, .Manufacturer = "Kenwood", .Name = "TS-811"},
            New HamlibRigInfo With {.Model = 2009, .Manufacturer = "Kenwood", .Name = "TS-850"},
            New HamlibRigInfo With {.Model = 2010, .Manufacturer = "Kenwood", .Name = "TS-870S"},
            New HamlibRigInfo With {.Model = 2041, .Manufacturer = "Kenwood", .Name = "TS-890S"},
            New HamlibRigInfo With {.Model = 2022, .Manufacturer = "Kenwood", .Name = "TS-930"},
            New HamlibRigInfo With {.Model = 2011, .Manufacturer = "Kenwood", .Name = "TS-940S"},
            New HamlibRigInfo With {.Model = 2012, .Manufacturer = "Kenwood", .Name = "TS-950S"},
            New HamlibRigInfo With {.Model = 2013, .Manufacturer = "Kenwood", .Name = "TS-950SDX"},
            New HamlibRigInfo With {.Model = 2039, .Manufacturer = "Kenwood", .Name = "TS-990S"},
            New HamlibRigInfo With {.Model = 25011, .Manufacturer = "KTH-SDR kit", .Name = "Si570 PIC-USB"},
            New HamlibRigInfo With {.Model = 2050, .Manufacturer = "Lab599", .Name = "TX-500"},
            New HamlibRigInfo With {.Model = 10004, .Manufacturer = "Lowe", .Name = "HF-235"},
            New HamlibRigInfo With {.Model = 1045, .Manufacturer = "M0NKA", .Name = "mcHF QRP"},
            New HamlibRigInfo With {.Model = 2049, .Manufacturer = "Malachite", .Name = "DSP"},
            New HamlibRigInfo With {.Model = 36001, .Manufacturer = "MDS", .Name = "4710"},
            New HamlibRigInfo With {.Model = 36002, .Manufacturer = "MDS", .Name = "9710"},
            New HamlibRigInfo With {.Model = 38001, .Manufacturer = "Micom", .Name = "Micom 2/3"},
            New HamlibRigInfo With {.Model = 3074, .Manufacturer = "Microtelecom", .Name = "Perseus"},
            New HamlibRigInfo With {.Model = 25008, .Manufacturer = "mRS", .Name = "miniVNA"},
            New HamlibRigInfo With {.Model = 25014, .Manufacturer = "N2ADR", .Name = "HiQSDR"},
            New HamlibRigInfo With {.Model = 10, .Manufacturer = "N2ADR James Ahlstrom", .Name = "Quisk", .PortTypeHint = "network"},
            New HamlibRigInfo With {.Model = 8, .Manufacturer = "N3FJP", .Name = "ACLog"},
            New HamlibRigInfo With {.Model = 2040, .Manufacturer = "OpenHPSDR", .Name = "PiHPSDR"},
            New HamlibRigInfo With {.Model = 3053, .Manufacturer = "Optoelectronics", .Name = "OptoScan456"},
            New HamlibRigInfo With {.Model = 3052, .Manufacturer = "Optoelectronics", .Name = "OptoScan535"},
            New HamlibRigInfo With {.Model = 28001, .Manufacturer = "Philips/Simoco", .Name = "PRM8060"},
            New HamlibRigInfo With {.Model = 2052, .Manufacturer = "QRPLabs", .Name = "QCX/QDX"},
            New HamlibRigInfo With {.Model = 2057, .Manufacturer = "QRPLabs", .Name = "QMX"},
            New HamlibRigInfo With {.Model = 11005, .Manufacturer = "Racal", .Name = "RA3702"},
            New HamlibRigInfo With {.Model = 11003, .Manufacturer = "Racal", .Name = "RA6790/GM"},
            New HamlibRigInfo With {.Model = 8004, .Manufacturer = "Radio Shack", .Name = "PRO-2052"},
            New HamlibRigInfo With {.Model = 24001, .Manufacturer = "RFT", .Name = "EKD-500"},
            New HamlibRigInfo With {.Model = 32004, .Manufacturer = "Rhode&Schwarz", .Name = "4100"},
            New HamlibRigInfo With {.Model = 27002, .Manufacturer = "Rohde&Schwarz", .Name = "EB200"},
            New HamlibRigInfo With {.Model = 27004, .Manufacturer = "Rohde&Schwarz", .Name = "EK895/6"},
            New HamlibRigInfo With {.Model = 27001, .Manufacturer = "Rohde&Schwarz", .Name = "ESMC"},
            New HamlibRigInfo With {.Model = 27003, .Manufacturer = "Rohde&Schwarz", .Name = "XK2100"},
            New HamlibRigInfo With {.Model = 27005, .Manufacturer = "Rohde&Schwarz", .Name = "XK852"},
            New HamlibRigInfo With {.Model = 25002, .Manufacturer = "SAT-Schneider", .Name = "DRT1"},
            New HamlibRigInfo With {.Model = 2056, .Manufacturer = "SDR Radio", .Name = "SDRConsole"},
            New HamlibRigInfo With {.Model = 2051, .Manufacturer = "SDRPlay", .Name = "SDRUno"},
            New HamlibRigInfo With {.Model = 2032, .Manufacturer = "SigFox", .Name = "Transfox"},
            New HamlibRigInfo With {.Model = 14004, .Manufacturer = "Skanti", .Name = "TRP 8255 S R"},
            New HamlibRigInfo With {.Model = 14002, .Manufacturer = "Skanti", .Name = "TRP8000"},
            New HamlibRigInfo With {.Model = 25009, .Manufacturer = "SoftRock", .Name = "Si570 AVR-USB"},
            New HamlibRigInfo With {.Model = 22001, .Manufacturer = "TAPR", .Name = "DSP-10"},
            New HamlibRigInfo With {.Model = 3064, .Manufacturer = "Ten-Tec", .Name = "Delta II"},
            New HamlibRigInfo With {.Model = 3051, .Manufacturer = "Ten-Tec", .Name = "Omni VI Plus"},
            New HamlibRigInfo With {.Model = 16003, .Manufacturer = "Ten-Tec", .Name = "RX-320"},
            New HamlibRigInfo With {.Model = 16012, .Manufacturer = "Ten-Tec", .Name = "RX-331"},
            New HamlibRigInfo With {.Model = 16004, .Manufacturer = "Ten-Tec", .Name = "RX-340"},
            New HamlibRigInfo With {.Model = 16005, .Manufacturer = "Ten-Tec", .Name = "RX-350"},
            New HamlibRigInfo With {.Model = 16007, .Manufacturer = "Ten-Tec", .Name = "TT-516 Argonaut V"},
            New HamlibRigInfo With {.Model = 16002, .Manufacturer = "Ten-Tec", .Name = "TT-538 Jupiter"},
            New HamlibRigInfo With {.Model = 16001, .Manufacturer = "Ten-Tec", .Name = "TT-550"},
            New HamlibRigInfo With {.Model = 16008, .Manufacturer = "Ten-Tec", .Name = "TT-565/566 Orion I/II"},
            New HamlibRigInfo With {.Model = 16009, .Manufacturer = "Ten-Tec", .Name = "TT-585 Paragon"},
            New HamlibRigInfo With {.Model = 16011, .Manufacturer = "Ten-Tec", .Name = "TT-588 Omni VII"},
            New HamlibRigInfo With {.Model = 16013, .Manufacturer = "Ten-Tec", .Name = "TT-599 Eagle"},
            New HamlibRigInfo With {.Model = 2054, .Manufacturer = "Thetis", .Name = ""},
            New HamlibRigInfo With {.Model = 5, .Manufacturer = "TRXManager", .Name = "TRXManager 5.7.630+"},
            New HamlibRigInfo With {.Model = 8002, .Manufacturer = "Uniden", .Name = "BC245xlt"},
            New HamlibRigInfo With {.Model = 8006, .Manufacturer = "Uniden", .Name = "BC250D"},
            New HamlibRigInfo With {.Model = 8001, .Manufacturer = "Uniden", .Name = "BC780xlt"},
            New HamlibRigInfo With {.Model = 8003, .Manufacturer = "Uniden", .Name = "BC895xlt"},
            New HamlibRigInfo With {.Model = 8012, .Manufacturer = "Uniden", .Name = "BC898T"},
            New HamlibRigInfo With {.Model = 8010, .Manufacturer = "Uniden", .Name = "BCD-396T"},
            New HamlibRigInfo With {.Model = 8011, .Manufacturer = "Uniden", .Name = "BCD-996T"},
            New HamlibRigInfo With {.Model = 1033, .Manufacturer = "Vertex Standard", .Name = "VX-1700"},
            New HamlibRigInfo With {.Model = 12004, .Manufacturer = "Watkins-Johnson", .Name = "WJ-8888"},
            New HamlibRigInfo With {.Model = 15009, .Manufacturer = "Winradio", .Name = "WR-G313"},
            New HamlibRigInfo With {.Model = 3088, .Manufacturer = "Xiegu", .Name = "G90"},
            New HamlibRigInfo With {.Model = 3076, .Manufacturer = "Xiegu", .Name = "X108G"},
            New HamlibRigInfo With {.Model = 3089, .Manufacturer = "Xiegu", .Name = "X5105"},
            New HamlibRigInfo With {.Model = 3087, .Manufacturer = "Xiegu", .Name = "X6100"},
            New HamlibRigInfo With {.Model = 3091, .Manufacturer = "Xiegu", .Name = "X6200"},
            New HamlibRigInfo With {.Model = 1017, .Manufacturer = "Yaesu", .Name = "FRG-100"},
            New HamlibRigInfo With {.Model = 1019, .Manufacturer = "Yaesu", .Name = "FRG-8800"},
            New HamlibRigInfo With {.Model = 1018, .Manufacturer = "Yaesu", .Name = "FRG-9600"},
            New HamlibRigInfo With {.Model = 1021, .Manufacturer = "Yaesu", .Name = "FT-100"},
            New HamlibRigInfo With {.Model = 1002, .Manufacturer = "Yaesu", .Name = "FT-1000"},
            New HamlibRigInfo With {.Model = 1003, .Manufacturer = "Yaesu", .Name = "FT-1000D"},
            New HamlibRigInfo With {.Model = 1024, .Manufacturer = "Yaesu", .Name = "FT-1000MP"},
            New HamlibRigInfo With {.Model = 1029, .Manufacturer = "Yaesu", .Name = "FT-2000"},
            New HamlibRigInfo With {.Model = 1027, .Manufacturer = "Yaesu", .Name = "FT-450"},
            New HamlibRigInfo With {.Model = 1046, .Manufacturer = "Yaesu", .Name = "FT-450D"},
            New HamlibRigInfo With {.Model = 1039, .Manufacturer = "Yaesu", .Name = "FT-600"},
            New HamlibRigInfo With {.Model = 1047, .Manufacturer = "Yaesu", .Name = "FT-650"},
            New HamlibRigInfo With {.Model = 1049, .Manufacturer = "Yaesu", .Name = "FT-710"},
            New HamlibRigInfo With {.Model = 1010, .Manufacturer = "Yaesu", .Name = "FT-736R"},
            New HamlibRigInfo With {.Model = 1005, .Manufacturer = "Yaesu", .Name = "FT-747GX"},
            New HamlibRigInfo With {.Model = 1006, .Manufacturer = "Yaesu", .Name = "FT-757GX"},
            New HamlibRigInfo With {.Model = 1007, .Manufacturer = "Yaesu", .Name = "FT-757GXII"},
            New HamlibRigInfo With {.Model = 1009, .Manufacturer = "Yaesu", .Name = "FT-767GX"},
            New HamlibRigInfo With {.Model = 1020, .Manufacturer = "Yaesu", .Name = "FT-817"},
            New HamlibRigInfo With {.Model = 1041, .Manufacturer = "Yaesu", .Name = "FT-818"},
            New HamlibRigInfo With {.Model = 1011, .Manufacturer = "Yaesu", .Name = "FT-840"},
            New HamlibRigInfo With {.Model = 1001, .Manufacturer = "Yaesu", .Name = "FT-847"},
            New HamlibRigInfo With {.Model = 1038, .Manufacturer = "Yaesu", .Name = "FT-847UNI"},
            New HamlibRigInfo With {.Model = 1022, .Manufacturer = "Yaesu", .Name = "FT-857"},
            New HamlibRigInfo With {.Model = 1015, .Manufacturer = "Yaesu", .Name = "FT-890"},
            New HamlibRigInfo With {.Model = 1036, .Manufacturer = "Yaesu", .Name = "FT-891"},
            New HamlibRigInfo With {.Model = 1023, .Manufacturer = "Yaesu", .Name = "FT-897"},
            New HamlibRigInfo With {.Model = 1043, .Manufacturer = "Yaesu", .Name = "FT-897D"},
            New HamlibRigInfo With {.Model = 1013, .Manufacturer = "Yaesu", .Name = "FT-900"},
            New HamlibRigInfo With {.Model = 1014, .Manufacturer = "Yaesu", .Name = "FT-920"},
            New HamlibRigInfo With {.Model = 1028, .Manufacturer = "Yaesu", .Name = "FT-950"},
            New HamlibRigInfo With {.Model = 1031, .Manufacturer = "Yaesu", .Name = "FT-980"},
            New HamlibRigInfo With {.Model = 1016, .Manufacturer = "Yaesu", .Name = "FT-990"},
            New HamlibRigInfo With {.Model = 1048, .Manufacturer = "Yaesu", .Name = "FT-990 Old Rom"},
            New HamlibRigInfo With {.Model = 1035, .Manufacturer = "Yaesu", .Name = "FT-991"},
            New HamlibRigInfo With {.Model = 1042, .Manufacturer = "Yaesu", .Name = "FTDX-10"},
            New HamlibRigInfo With {.Model = 1040, .Manufacturer = "Yaesu", .Name = "FTDX-101D"},
            New HamlibRigInfo With {.Model = 1044, .Manufacturer = "Yaesu", .Name = "FTDX-101MP"},
            New HamlibRigInfo With {.Model = 1034, .Manufacturer = "Yaesu", .Name = "FTDX-1200"},
            New HamlibRigInfo With {.Model = 1037, .Manufacturer = "Yaesu", .Name = "FTDX-3000"},
            New HamlibRigInfo With {.Model = 1032, .Manufacturer = "Yaesu", .Name = "FTDX-5000"},
            New HamlibRigInfo With {.Model = 1030, .Manufacturer = "Yaesu", .Name = "FTDX-9000"},
            New HamlibRigInfo With {.Model = 1050, .Manufacturer = "Yaesu", .Name = "FTDX-9000 Old"},
            New HamlibRigInfo With {.Model = 1025, .Manufacturer = "Yaesu", .Name = "MARK-V Field FT-1000MP"},
            New HamlibRigInfo With {.Model = 1004, .Manufacturer = "Yaesu", .Name = "MARK-V FT-1000MP"},
            New HamlibRigInfo With {.Model = 1026, .Manufacturer = "Yaesu", .Name = "VR-5000"}
        }
    End Sub

    ''' <summary>
    ''' Recognises only the bare port-name form as text. It does not check that such a port exists.
    ''' </summary>
    Private Shared Function IsComPort(value As String) As Boolean
        ' Null, empty and whitespace-only values count as not a COM port, which makes them pass
        ' endpoint validation.
        If String.IsNullOrWhiteSpace(value) Then Return False
        ' The whole trimmed value must be COM followed by one or more digits, in any letter case.
        ' "COM3", "com12" and " COM7 " match, while "COM", "COM3:" or "\\.\COM10" do not and are
        ' treated as non-serial endpoints. With default options, .NET's \d also matches non-ASCII
        ' decimal digits.
        Return Text.RegularExpressions.Regex.IsMatch(value.Trim(), "^COM\d+$",
                                                     Text.RegularExpressions.RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Returns True when the endpoint suits the model or when nothing is known to object to it. It
    ''' returns False only for a COM port given to a model whose hint is network, udp_network or
    ''' device. errorMessage is filled only on a False result.
    ''' </summary>
    Public Shared Function TryValidateEndpoint(modelId As Integer, endpoint As String, ByRef errorMessage As String) As Boolean
        ' Cleared first so that a caller reusing its variable never sees a message left from an
        ' earlier failed call after a True result.
        errorMessage = Nothing

        ' The lookup goes through GetByModel, so it sees any change made to the shared list
        ' through GetAll or FindByName.
        Dim info = GetByModel(modelId)
        ' An unknown model number is not rejected, so a model missing from this catalog can still
        ' be used with any endpoint.
        If info Is Nothing Then Return True

        ' A missing hint becomes an empty string, and the value is trimmed and lowered, so "
        ' Network " and "NETWORK" compare equal to "network".
        Dim portType = (If(info.PortTypeHint, String.Empty)).Trim().ToLowerInvariant()
        ' Models without a hint place no restriction on the endpoint.
        If portType.Length = 0 Then Return True

        ' Only an endpoint that looks like a serial port is rejected. A host:port string, a path,
        ' an empty value or any malformed text passes here, so this check never confirms that a
        ' network endpoint is well formed. Because IsComPort returns False for null or blank
        ' input, a missing endpoint is reported as valid.
        If Not IsComPort(endpoint) Then Return True

        ' Each message embeds the endpoint exactly as passed in, untrimmed. Each rejecting branch
        ' leaves errorMessage set and returns False.
        Select Case portType
            ' Reached only when the trimmed, lowered hint is exactly "network" and the endpoint
            ' matched IsComPort. In the table this hint is set on FlexRadio 6xxx, the eight
            ' SmartSDR Slice entries A to H, FLRig, Hamlib NET rigctl and Quisk. For example,
            ' model 2 with endpoint "COM3" ends up here. Because the hint was lowered before the
            ' Select, the case labels must stay in lower case. A label written as "Network" would
            ' never match, and such models would fall through to Case Else and be accepted.
            Case "network"
                ' The German text names the model through info.DisplayName and then quotes the
                ' endpoint verbatim. So for " COM7 " the spaces show up in the message even though
                ' IsComPort matched the trimmed form. For model 2 and "COM3", the message ends
                ' with "nicht COM3." The text suggests host:port as the expected form, but nothing
                ' in this method checks that shape. A caller that follows the hint and passes any
                ' non-COM text will get True on the next call.
                errorMessage = $"{info.DisplayName} erwartet laut Hamlib einen TCP Endpoint wie host:port, nicht {endpoint}."
                Return False
            ' Only the DTTS Microwave Society "DttSP UDP" entry, model 23004, carries this hint in
            ' the table. This branch therefore fires only for that model, or for an entry changed
            ' through the shared list, when given something like "com12". The case-insensitive
            ' match in IsComPort means the lower-case port name is rejected just as "COM12" would
            ' be.
            Case "udp_network"
                ' This wording differs from the TCP message only in the protocol word. The Boolean
                ' result is False in both cases, so a caller can tell a TCP rejection from a UDP
                ' one only by reading the text or by looking up the model's PortTypeHint itself.
                errorMessage = $"{info.DisplayName} erwartet laut Hamlib einen UDP Endpoint wie host:port, nicht {endpoint}."
                Return False
            ' Only model 23003, "DttSP IPC", carries the "device" hint. It rejects a bare port
            ' name, yet a device path passes. For model 23003, "COM10" fails here, but "\\.\COM10"
            ' never reaches this Select, because IsComPort does not match it. So the check
            ' separates bare serial names from other text, not serial devices from IPC paths.
            Case "device"
                ' Like the other two messages, this one holds the DisplayName and the untrimmed
                ' endpoint. It is the only one that names a path rather than a host:port form as
                ' the expected input. Because errorMessage is ByRef, the text reaches the caller
                ' only through the variable it passed in. Nothing is logged or thrown here.
                errorMessage = $"{info.DisplayName} erwartet laut Hamlib einen Device/IPC-Pfad, nicht {endpoint}."
                ' Returning False is the only way this method reports a rejection. Every True path
                ' leaves errorMessage at the Nothing set at the start, so checking errorMessage
                ' for Nothing gives the same answer as the return value.
                Return False
            ' A hint value other than the three handled above, including a misspelling in the
            ' table, is accepted silently rather than reported.
            Case Else
                ' With the table as built in Shared Sub New, every PortTypeHint is "network",
                ' "udp_network" or "device", so this branch is reached only after an entry's hint
                ' has been changed or added through the list returned by GetAll or FindByName. It
                ' keeps the method's rule that an unrecognised restriction never blocks an
                ' endpoint. errorMessage stays Nothing here, as on the other True paths.
                Return True
        End Select
    End Function

    ''' <summary>Liefert eine Liste aller bekannten Hamlib-Modelle.</summary>
    Public Shared Function GetAll() As List(Of HamlibRigInfo)
        ' Hands out the shared list itself, not a copy. Adding, removing or editing entries
        ' through the returned list changes what every later call to GetAll, GetByModel,
        ' FindByName and TryValidateEndpoint sees.
        Return rigs
    End Function

    ''' <summary>Sucht ein Modell anhand der Model-Nummer.</summary>
    Public Shared Function GetByModel(modelId As Integer) As HamlibRigInfo
        ' Linear scan in list order that returns Nothing for a model number not in the catalog. If
        ' a number appeared twice, the first entry would win and hide the later one.
        Return rigs.FirstOrDefault(Function(r) r.Model = modelId)
    End Function

    ''' <summary>Case-insensitive Suche anhand des DisplayName.</summary>
    Public Shared Function FindByName(term As String) As List(Of HamlibRigInfo)
        ' Trimming happens before lowering. The null-conditional operators let a Nothing term
        ' reach the blank check below instead of throwing.
        term = term?.Trim()?.ToLowerInvariant()
        ' A null, empty or blank term returns the same shared list as GetAll, not a new one, so
        ' the same care about modifying the result applies. For a non-blank term the result is a
        ' freshly built list.
        If String.IsNullOrWhiteSpace(term) Then Return rigs
        ' Substring match, not prefix or whole word, so "ic-7" returns every entry whose
        ' DisplayName contains it, such as IC-7000, IC-7100 and IC-7300. Both sides are lowered
        ' with the invariant culture, so the match does not depend on the current UI culture.
        ' Results keep the catalog order.
        Return rigs.Where(Function(r) r.DisplayName.ToLowerInvariant().Contains(term)).ToList()
    End Function

End Class
