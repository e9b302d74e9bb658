' Declares two enumerations for the LED area: equipment connection or alarm states, and equipment
' types whose zero value is none.
Imports CommunityToolkit.Mvvm.ComponentModel

Namespace BLL.LED
    Public Enum EqStatus
        断开
        连接
        正常
        报警
    End Enum

    Public Enum EqType
        none

        包装累计

        包装时段

        测试累计

        测试时段

        组装累计

        组装时段


    End Enum

End Namespace
