/*
 * Declares managed mirrors of the COM IFilter text-extraction interface and the enums and structs
 * its methods exchange. A document is read by calling Init once, then GetChunk repeatedly, and
 * GetText or GetValue for each chunk depending on the chunk's state.
 */
namespace DotNetNuke.Professional.SearchCrawler.SearchSpider {
  using System;
  using System.Runtime.InteropServices;
  using System.Security;
  using System.Security.Cryptography.X509Certificates;
  public enum CHUNKSTATE {
    CHUNK_TEXT = 0x1,
    CHUNK_VALUE = 0x2,
    CHUNK_FILTER_OWNED_VALUE = 0x4
  }
  public enum CHUNK_BREAKTYPE {
    CHUNK_NO_BREAK = 0,
    CHUNK_EOW = 1,
    CHUNK_EOS = 2,
    CHUNK_EOP = 3,
    CHUNK_EOC = 4
  }
  public struct FULLPROPSPEC {
    public Guid guidPropSet;
    public PROPSPEC psProperty;
  }
  /// <summary>
  /// propid and lpwstr share offset 4, so only one is meaningful; ulKind tells which one the native
  /// side filled in.
  /// </summary>
  [StructLayout(LayoutKind.Explicit)]
  public struct PROPSPEC {
    [FieldOffset(0)]
    public Int32 ulKind;
    [FieldOffset(4)]
    public Int32 propid;
    [FieldOffset(4)]
    public IntPtr lpwstr;
  }
  [ComImport()]
  [Guid("89BCB740-6119-101A-BCB7-00DD010655AF")]
  [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
  internal interface IFilter {
    /// <summary>
    /// PreserveSig makes these methods return the native status code instead of throwing, so every
    /// caller must check the returned value.
    /// </summary>
    [PreserveSig()]
    IFilterReturnCode Init(
      IFILTER_INIT grfFlags,
      Int32 cAttributes,
      IntPtr aAttributes,
      [Out()]
      out IFILTER_FLAGS pdwFlags);

    [PreserveSig()]
    IFilterReturnCode GetChunk([Out()] out STAT_CHUNK pStat);

    /// <summary>
    /// On input pcwcBuffer is the buffer's capacity in characters; on return it holds the count
    /// written, which SizeParamIndex ties to awcBuffer.
    /// </summary>
    [PreserveSig()]
    IFilterReturnCode GetText(
        ref UInt32 pcwcBuffer,
        [Out]
        [MarshalAs(UnmanagedType.LPArray, ArraySubType = UnmanagedType.U2, SizeParamIndex = 0)]
        char[] awcBuffer
        );

    [PreserveSig()]
    Int32 GetValue(
       ref IntPtr PropVal
       );

    [PreserveSig()]
    Int32 BindRegion(
      ref FILTERREGION origPos,
      ref Guid riid,
      ref object ppunk);
  }
  [Flags()]
  internal enum IFILTER_FLAGS {
    IFILTER_FLAGS_OLE_PROPERTIES = 1
  }
  internal struct FILTERREGION {
    public Int32 idChunk;
    public Int32 cwcStart;
    public Int32 cwcExtent;
  }
} // namespace DotNetNuke.Professional.SearchCrawler.SearchSpider
