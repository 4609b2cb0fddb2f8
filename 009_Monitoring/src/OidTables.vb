''' <summary>
''' Holds only a nested enumeration whose 35 members map one-to-one onto the integers 0 through 34,
''' each member named after its own value; the class has no other fields or methods.
''' </summary>
Friend Class OidTables

    Enum OidKind
        Oid0 = 0
        Oid1 = 1
        Oid2 = 2
        Oid3 = 3
        Oid4 = 4
        Oid5 = 5
        Oid6 = 6
        Oid7 = 7
        Oid8 = 8
        Oid9 = 9
        Oid10 = 10
        Oid11 = 11
        Oid12 = 12
        Oid13 = 13
        Oid14 = 14
        Oid15 = 15
        Oid16 = 16
        Oid17 = 17
        Oid18 = 18
        Oid19 = 19
        Oid20 = 20
        Oid21 = 21
        Oid22 = 22
        Oid23 = 23
        Oid24 = 24
        Oid25 = 25
        Oid26 = 26
        Oid27 = 27
        Oid28 = 28
        Oid29 = 29
        Oid30 = 30
        Oid31 = 31
        Oid32 = 32
        Oid33 = 33
        Oid34 = 34
    End Enum

End Class
