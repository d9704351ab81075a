''' <summary>
''' The masters most reports walk: the company year, two states with an area each, three HQs
''' (districts), four parties, three products, and an MSR/ASM/RSM/DSM line. Tests add their own
''' transactions.
''' </summary>
Public Module Seed
    ''' <summary>
    ''' The company year runs from 1 April 2019 to 31 March 2020. The date tests rely on it both for
    ''' blank dates and for the out-of-year check. The date literals in the SQL are month first.
    ''' </summary>
    Public Function NewSeededDb() As String
        Dim cs As String = NewDb()
        ' PUNE and NASHIK lie in WEST MH and SURAT in SOUTH GJ, which is why an area pick of WEST
        ' MH drops DELTA of SURAT. MSR ONE reports to ASM ONE, and MSR TWO to ASM TWO. ALPHA and
        ' BETA (PUNE) belong to MSR ONE, and GAMMA (NASHIK) and DELTA (SURAT) to MSR TWO.
        Exec(cs,
             "INSERT INTO company (city, prefix, yearfrom, yearto) VALUES ('Pune', 'A', #04/01/2019#, #03/31/2020#)",
             "INSERT INTO state (stateno, statename) VALUES (1, 'MAHARASHTRA')",
             "INSERT INTO state (stateno, statename) VALUES (2, 'GUJARAT')",
             "INSERT INTO area (areano, areaname, stateno) VALUES (1, 'WEST MH', 1)",
             "INSERT INTO area (areano, areaname, stateno) VALUES (2, 'SOUTH GJ', 2)",
             "INSERT INTO district (districtno, districtname, areano) VALUES (1, 'PUNE', 1)",
             "INSERT INTO district (districtno, districtname, areano) VALUES (2, 'NASHIK', 1)",
             "INSERT INTO district (districtno, districtname, areano) VALUES (3, 'SURAT', 2)",
             "INSERT INTO dsm (dsmno, dsmname) VALUES (1, 'DSM ONE')",
             "INSERT INTO rsm (rsmno, rsmname, dsmno) VALUES (1, 'RSM ONE', 1)",
             "INSERT INTO asm (asmno, asmname, rsmno) VALUES (1, 'ASM ONE', 1)",
             "INSERT INTO asm (asmno, asmname, rsmno) VALUES (2, 'ASM TWO', 1)",
             "INSERT INTO msr (msrno, msrname, asmno, pcode) VALUES (1, 'MSR ONE', 1, 1)",
             "INSERT INTO msr (msrno, msrname, asmno, pcode) VALUES (2, 'MSR TWO', 2, 3)",
             "INSERT INTO party (pcode, pname, city, partydistrict, msrno, accounttype) VALUES (11, 'ALPHA MEDICALS', 'PUNE', 1, 1, 1)",
             "INSERT INTO party (pcode, pname, city, partydistrict, msrno, accounttype) VALUES (12, 'BETA PHARMA', 'PUNE', 1, 1, 1)",
             "INSERT INTO party (pcode, pname, city, partydistrict, msrno, accounttype) VALUES (13, 'GAMMA STORES', 'NASHIK', 2, 2, 1)",
             "INSERT INTO party (pcode, pname, city, partydistrict, msrno, accounttype) VALUES (14, 'DELTA AGENCY', 'SURAT', 3, 2, 1)",
             "INSERT INTO product (pno1, pname, groupname, salerate, mrp, pack1, saleable) VALUES (1, 'PARACIP', 'TABLETS', 10, 15, 10, true)",
             "INSERT INTO product (pno1, pname, groupname, salerate, mrp, pack1, saleable) VALUES (2, 'COUGHEX', 'SYRUPS', 50, 70, 1, true)",
             "INSERT INTO product (pno1, pname, groupname, salerate, mrp, pack1, saleable) VALUES (3, 'VITAMAX', 'TABLETS', 20, 30, 10, true)")
        Return cs
    End Function
End Module
