''' <summary>
''' Image texts shared by the tests.
''' </summary>
Friend Module TestImages

   ''' <summary>An STM32 Intel HEX image with a Rev0 header at 0x08001200 ("DEMO-R0", 1.2.3).</summary>
   Public ReadOnly Rev0Hex As String = String.Join(vbLf,
      ":020000040800F2",
      ":10100000000102030405060708090A0B0C0D0E0F68",
      ":10101000000102030405060708090A0B0C0D0E0F58",
      ":10120000BEBAFECA00201230125012FFFFFFFFFFCD",
      ":10121000FFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFDE",
      ":1012200001020300FFFFFFFFFFFFFFFFFFFFFFFFC4",
      ":10123000323032342E30312E3331000031323A33F5",
      ":10124000343A353600000000FFFFFFFFFFFFFFFFCD",
      ":1012500044454D4F2D523000FFFFFFFFFFFFFFFFC2",
      ":10126000FFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFF8E",
      ":10127000FFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFF7E",
      ":00000001FF")

   ''' <summary>Writes text to a new temporary file with the given extension and returns its path.</summary>
   Public Function TempFile(strText As String, Optional strExtension As String = ".hex") As String
      Dim strPath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & strExtension)
      File.WriteAllText(strPath, strText)
      Return strPath
   End Function

End Module
