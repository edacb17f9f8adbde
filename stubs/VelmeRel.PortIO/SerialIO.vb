' Stand-in for the maker's VelmeRel.PortIO serial library (not served by any registry).
Namespace VelmeRel.PortIO

    Partial Public Class SerialIO

        Public Enum BaudRateValue
            br75_bps
            br110_bps
            br134_bps
            br150_bps
            br300_bps
            br600_bps
            br1200_bps
            br1800_bps
            br2400_bps
            br4800_bps
            br7200_bps
            br9600_bps
            br14400_bps
            br19200_bps
            br38400_bps
            br57600_bps
            br115200_bps
            br128000_bps
            br256000_bps
        End Enum

    End Class

End Namespace
