' Declares named integer status codes, each name carrying its own value, in bands starting at 1,
' 501, 801, 901, 1001, 1101, 1301, 1501 and 1801. Under Option Strict On, an Integer must be
' converted explicitly, for example with CType, before it can be used as a StatusCode.
Option Strict On

''' <summary>
''' Friend limits use to this assembly, and with no As clause the underlying type is Integer.
''' CType(1508, StatusCode) still succeeds even though no member has that value.
''' </summary>
Friend Enum StatusCode

    Code1 = 1
    Code2 = 2
    Code3 = 3
    Code4 = 4
    Code5 = 5
    Code6 = 6
    Code7 = 7
    Code8 = 8
    Code9 = 9
    Code10 = 10
    Code11 = 11
    Code12 = 12
    Code13 = 13
    Code14 = 14
    Code15 = 15
    Code16 = 16
    Code17 = 17
    Code18 = 18
    Code19 = 19
    Code20 = 20
    Code21 = 21
    Code22 = 22
    Code23 = 23
    Code24 = 24
    Code25 = 25
    Code26 = 26
    Code27 = 27
    Code28 = 28
    Code29 = 29
    Code30 = 30
    Code31 = 31
    Code32 = 32
    Code33 = 33
    Code34 = 34
    Code35 = 35
    Code36 = 36
    Code37 = 37
    Code38 = 38

    ''' <summary>
    ''' Every value is set explicitly, so renumbering a member changes the integer that code stores
    ''' or compares.
    ''' </summary>
    Code501 = 501
    Code502 = 502
    Code503 = 503
    Code504 = 504
    Code505 = 505
    Code506 = 506
    Code507 = 507

    Code801 = 801
    Code802 = 802
    Code803 = 803
    Code804 = 804
    Code805 = 805
    Code806 = 806
    Code807 = 807
    Code808 = 808
    Code809 = 809
    Code810 = 810
    Code811 = 811
    Code812 = 812
    Code813 = 813

    Code901 = 901
    Code902 = 902
    Code903 = 903
    Code904 = 904

    Code1001 = 1001
    Code1002 = 1002
    Code1003 = 1003
    Code1004 = 1004
    Code1005 = 1005

    Code1101 = 1101
    Code1102 = 1102
    Code1103 = 1103
    Code1104 = 1104
    Code1105 = 1105
    Code1106 = 1106
    Code1107 = 1107
    Code1108 = 1108
    Code1109 = 1109
    Code1110 = 1110
    Code1111 = 1111
    Code1112 = 1112
    Code1113 = 1113
    Code1114 = 1114
    Code1115 = 1115

    Code1301 = 1301
    Code1302 = 1302
    Code1303 = 1303
    Code1304 = 1304

    Code1501 = 1501
    Code1502 = 1502
    Code1503 = 1503
    Code1504 = 1504
    Code1505 = 1505
    Code1506 = 1506
    Code1507 = 1507
    Code1509 = 1509

    Code1801 = 1801

End Enum
