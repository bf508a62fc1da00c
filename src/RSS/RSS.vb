' Two integer enums name receiver setups and colour resolutions; ColorRes values are set
' explicitly, not by order.
Namespace RSS
Public Enum ReceiverType As Integer
  ICOMTuneMode
  RadioComPort
  FSX200
  FSX10bit
  FSX12bit
  FSX12bitSwitching
  SDR14
  RTLDongle
  RTLWideSpectrum
  DPS
  SingleReceiver
  DualReceiver
End Enum
Public Enum ColorRes As Integer
  bipolar = 0
  tenbit = 4
  twelvebit = 1
End Enum
End Namespace
