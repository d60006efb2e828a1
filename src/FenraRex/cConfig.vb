''' <summary>
''' Settings of the escape-route commands: grid and tolerance values, and the layer, block and
''' attribute names they read and write. Every command makes its own New cConfig.
''' </summary>
Public Class cConfig
    Public Tolerance As Double = 0.01
    ''' <summary>Potential grid spacing in drawing units (metres).</summary>
    Public Pot_size As Double = 0.5
    ''' <summary>Potential added per straight grid step, so the potential is a walking distance.</summary>
    Public Pot_GerVal As Double = 0.5
    ''' <summary>Potential added per diagonal grid step.</summary>
    Public Pot_ScrVal As Double = 0.7071
    Public MaxvirtDoordist As Double = 2.0
    Public Moebeloffset As Double = 0.1

    Public RoomPolyLayer As String = "ARRARAID-G-------0--"
    Public RoomBlockLayer As String = "ARRARAID-B-------0--"
    Public RoomIDAtt As String = "RAUM_ID"
    Public RoomNameAtt As String = "RAUM_NAME"
    Public RoomPersAnz As String = "PERS_ANZAHL"
    Public StiegenhausPersAttName As String = "STIEGE_PERS"
    Public GateBlockName As String = "BS_FW_TUER"
    Public GateBlockLayer As String = "FWSYTUER-B-------G--"
    Public GateBlockPersAttName As String = "PERSONEN"
    Public StartBlockName As String = "BS_FW_START"
    Public StartBlockLayer As String = "FWSYNODE-B-------G--"
    Public DestBlockLayer As String = "FWSYZIEL-B-------G--"
    Public PersBlockName As String = "BS_FW_PERSON"
    Public PersBlockLayer As String = "FWSYPERS-B-------G--"
    Public PersBlockPersCntAtt As String = "PERS_ANZAHL"
    Public Moebellayer As String = "ARMOEBEL-B-------0--"
    Public InnenwandLayer As String = "ARWANDIN-H-------0--"

    ' Result layers: DeleteOldLines erases them whole, so none of them is an input layer.
    Public VirtualGateLayer As String = "FWSYVIRT-B-------E--"
    Public DirectPolyLayer As String = "FWSYDIRE-P-------E--"
    Public PotPolyLayer As String = "FWSYPOTL-P-------E--"
    Public PotBestPolyLayer As String = "FWSYBEST-P-------E--"
    Public PotBest2PolyLayer As String = "FWSYBES2-P-------E--"
    Public PotNodesPolyLayer As String = "FWSYSEGM-B-------E--"
    Public PotNodesGesPolyLayer As String = "FWSYKNOT-P-------E--"
    Public Pot_Markblock As String = "BS_FW_POT"
    Public Pot_MarkblockLayer As String = "FWSYPOTM-B-------E--"

    ''' <summary>
    ''' A room is a staircase (Stiege, Stiegenhaus) when its name says so, in any case.
    ''' </summary>
    Public Function CheckIfRoomIsStiege(RoomName As String) As Boolean
        Return InStr(RoomName, "stiege", CompareMethod.Text) > 0
    End Function
End Class
