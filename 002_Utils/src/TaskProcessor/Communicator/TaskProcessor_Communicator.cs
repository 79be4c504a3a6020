/*
 * Holds task settings objects that each keep their own defaults and move their fields to and from
 * keys of one IniFile section. Get overwrites every field from the file, with the same defaults as
 * the field initializers when a key is absent, and Set writes the fields back. FromIni creates a
 * fresh object and calls Get. Clone, Assign and Equals copy and compare the same fields. Most Get
 * and Set methods put entryNamePrefix in front of each key name so several objects can share one
 * section, while Tp_InsertEmptyPages, Tp_Scale and Tp_SMTPServerSettings use fixed key names.
 */
using System;
using System.Collections.Generic;
using System.Text;
using Utils;
using Utils.Gfx;

namespace TaskProcessor.Communicator
{
  /// <summary>
  /// Page range plus pixel type and dithering flag, read and written under the keys PageRange,
  /// PixelType and Dithering.
  /// </summary>
  public class Tp_GrayscalePages : Tp_Base
  {
    public string pageRange = "all";
    public PixelType pixelType = PixelType.GRAY_8;
    public bool dithering = true;

    /// <summary>
    /// A null prefix is allowed because concatenating null with a string in C# yields just the key
    /// name, so the keys become plain "PageRange" and so on.
    /// </summary>
    public static Tp_GrayscalePages FromIni( IniFile ini, string section, string entryNamePrefix = null )
    {
      var rv = new Tp_GrayscalePages();
      rv.Get( ini, section, entryNamePrefix );
      return rv;
    }

    public Tp_GrayscalePages Clone()
    {
      return new Tp_GrayscalePages
      {
        pageRange = pageRange,
        pixelType = pixelType,
        dithering = dithering
      };
    }

    public override void Get( IniFile ini, string section, string entryNamePrefix = null )
    {
      pageRange = ini.GetString( section, entryNamePrefix + "PageRange", "all" );
      // The enum is stored as its integer value, so the cast accepts any integer found in the
      // file, including one with no named member.
      pixelType = (PixelType)ini.GetInt( section, entryNamePrefix + "PixelType", (int)PixelType.GRAY_8 );
      dithering = ini.GetBool( section, entryNamePrefix + "Dithering", true );
    }

    public override void Set( IniFile ini, string section, string entryNamePrefix = null )
    {
      ini.SetString( section, entryNamePrefix + "PageRange", pageRange );
      ini.SetInt( section, entryNamePrefix + "PixelType", (int)pixelType );
      ini.SetBool( section, entryNamePrefix + "Dithering", dithering );
    }

    /// <summary>
    /// A null rhs leaves this object unchanged instead of throwing.
    /// </summary>
    public void Assign( in Tp_GrayscalePages rhs )
    {
      if ( rhs != null )
      {
        this.pageRange = rhs.pageRange;
        this.pixelType = rhs.pixelType;
        this.dithering = rhs.dithering;
      }
    }

    /// <summary>
    /// Equality is by field values; a null rhs is never equal.
    /// </summary>
    public bool Equals( in Tp_GrayscalePages rhs ) => rhs != null &&
      pageRange == rhs.pageRange && pixelType == rhs.pixelType && dithering == rhs.dithering;
  }

  /// <summary>
  /// Same layout as the grayscale settings, with page orientation and rotation direction in place
  /// of pixel type and dithering.
  /// </summary>
  public class Tp_AutoRotatePages : Tp_Base
  {
    public string pageRange = "all";
    public PageOrientation pageOrientation = PageOrientation.AsInDocument;
    public bool rotationClockwise = true;

    public static Tp_AutoRotatePages FromIni( IniFile ini, string section, string entryNamePrefix )
    {
      var rv = new Tp_AutoRotatePages();
      rv.Get( ini, section, entryNamePrefix );
      return rv;
    }

    public Tp_AutoRotatePages Clone()
    {
      return new Tp_AutoRotatePages {
        pageRange = pageRange,
        pageOrientation = pageOrientation,
        rotationClockwise = rotationClockwise
      };
    }

    public override void Get( IniFile ini, string section, string entryNamePrefix )
    {
      pageRange = ini.GetString( section, entryNamePrefix + "PageRange", "all" );
      pageOrientation = (PageOrientation)ini.GetInt( section, entryNamePrefix + "PageOrientation", (int)PageOrientation.AsInDocument );
      rotationClockwise = ini.GetBool( section, entryNamePrefix + "RotationClockwise", true );
    }

    public override void Set( IniFile ini, string section, string entryNamePrefix )
    {
      ini.SetString( section, entryNamePrefix + "PageRange", pageRange );
      ini.SetInt( section, entryNamePrefix + "PageOrientation", (int)pageOrientation );
      ini.SetBool( section, entryNamePrefix + "RotationClockwise", rotationClockwise );
    }

    public void Assign( in Tp_AutoRotatePages rhs )
    {
      if ( rhs != null )
      {
        this.pageRange = rhs.pageRange;
        this.pageOrientation = rhs.pageOrientation;
        this.rotationClockwise = rhs.rotationClockwise;
      }
    }

    public bool Equals( in Tp_AutoRotatePages rhs ) => rhs != null &&
      pageRange == rhs.pageRange && pageOrientation == rhs.pageOrientation && rotationClockwise == rhs.rotationClockwise;
  }

  /// <summary>
  /// Maps a page number to the list of pages inserted there; each inserted page either refers to an
  /// existing page by index or has none, and carries a size in inches.
  /// </summary>
  public class Tp_InsertEmptyPages : Tp_Base
  {
    public class PageToInsert
    {
      /// <summary>
      /// Null means the page has no existing page index; Set writes this as a false flag followed
      /// by -1.
      /// </summary>
      public int? existingPageIndex;
      public decimal pageWidthInches;
      public decimal pageHeightInches;
    }

    public Dictionary<int, List<PageToInsert>> pagesToInsert = new Dictionary<int, List<PageToInsert>>();

    public static Tp_InsertEmptyPages FromIni( IniFile ini, string section, string entryNamePrefix = "" )
    {
      var rv = new Tp_InsertEmptyPages();
      rv.Get( ini, section, entryNamePrefix );
      return rv;
    }

    /// <summary>
    /// The dictionary copy constructor copies the key/value pairs, so the clone gets a new
    /// dictionary but shares its lists and PageToInsert objects with this instance.
    /// </summary>
    public Tp_InsertEmptyPages Clone()
    {
      return new Tp_InsertEmptyPages {
        pagesToInsert = new Dictionary<int, List<PageToInsert>>( pagesToInsert )
      };
    }

    /// <summary>
    /// Reads a count from "Items" and then keys P_0, P_1 and so on; entryNamePrefix is not used in
    /// any key name.
    /// </summary>
    public override void Get( IniFile ini, string section, string entryNamePrefix = "" )
    {
      pagesToInsert.Clear();

      // Clearing first means a missing or zero count leaves the dictionary empty.
      int items = ini.GetInt( section, "Items", 0 );
      int iP = 0;
      for ( int i = 0; i < items; i++ )
      {
        var keyName = $"P_{iP++}";
        var pValues = ini.GetKey( section, keyName );
        // The first missing or empty key stops the whole read, so any later keys are ignored even
        // if Items counts them.
        if ( pValues?.IsEmpty() ?? true )
        {
          break;
        }

        // Each key holds the page number followed by groups of four values: existence flag, page
        // index, width and height. With 9 values this gives (9 - 1) / 4 = 2 groups; with 8 values
        // it gives 1 group, and the last three values are not read.
        var dataItems = (pValues.Values.Count - 1) / 4;
        if ( dataItems < 1 )
        {
          // A key with fewer than five values ends reading here, including a key that Set wrote
          // for an empty list.
          break;
        }

        int j = 0;
        var pageNo = ini.GetNullableInt( section, keyName, default(int?), j++ );
        if ( !pageNo.HasValue )
        {
          break;
        }

        var list = new List<PageToInsert>();
        for ( int k = 0; k < dataItems; k++ )
        {
          var exists = ini.GetNullableBool( section, keyName, default(bool?), j++ );
          var existingPageIndex = ini.GetNullableInt( section, keyName, default(int?), j++ );
          var width = ini.GetNullableDecimal( section, keyName, default(decimal?), j++ );
          var height = ini.GetNullableDecimal( section, keyName, default(decimal?), j++ );
          // A group with any unreadable value ends this key's list, but groups already parsed are
          // kept.
          if ( !exists.HasValue || !existingPageIndex.HasValue || !width.HasValue || !height.HasValue )
          {
            break;
          }

          // The index is kept only when the flag is true, which undoes the -1 that Set writes for
          // a null index.
          list.Add( new PageToInsert() {
            existingPageIndex = exists.Value ? existingPageIndex : default(int?),
            pageWidthInches = width.Value,
            pageHeightInches = height.Value,
          } );
        }

        // Page numbers that yielded no groups are left out; a repeated page number overwrites the
        // earlier entry.
        if ( !list.IsEmpty() )
        {
          pagesToInsert[pageNo.Value] = list;
        }
      }
    }

    public override void Set( IniFile ini, string section, string entryNamePrefix = "" )
    {
      // Keys are numbered in dictionary enumeration order, so the P_n numbering does not follow
      // page number order.
      ini.SetInt( section, "Items", pagesToInsert.Count );
      int iP = 0;
      foreach ( var kv in pagesToInsert )
      {
        int j = 0;
        var keyName = $"P_{iP++}";
        ini.SetInt( section, keyName, kv.Key, j++ );
        foreach ( var ptu in kv.Value )
        {
          ini.SetBool( section, keyName, ptu.existingPageIndex.HasValue, j++ );
          ini.SetInt( section, keyName, ptu.existingPageIndex ?? ( -1 ), j++ );
          ini.SetDecimal( section, keyName, ptu.pageWidthInches, j++ );
          ini.SetDecimal( section, keyName, ptu.pageHeightInches, j++ );
        }
      }
    }

    public void Assign( in Tp_InsertEmptyPages rhs )
    {
      if ( rhs != null )
      {
        // Like Clone, the new dictionary shares its lists with rhs.
        pagesToInsert = new Dictionary<int, List<PageToInsert>>( rhs.pagesToInsert );
      }
    }

    public bool Equals( in Tp_InsertEmptyPages rhs ) => rhs != null &&
      PagesEqual( pagesToInsert, rhs.pagesToInsert );

    /// <summary>
    /// Key order does not matter, but each list is compared item by item in order, so the same
    /// pages in a different order are not equal.
    /// </summary>
    private static bool PagesEqual( Dictionary<int, List<PageToInsert>> a, Dictionary<int, List<PageToInsert>> b )
    {
      if ( a.Count != b.Count )
      {
        return false;
      }

      foreach ( var kv in a )
      {
        if ( !b.TryGetValue( kv.Key, out var other ) || kv.Value.Count != other.Count )
        {
          return false;
        }

        for ( int i = 0; i < kv.Value.Count; i++ )
        {
          var p = kv.Value[i];
          var q = other[i];
          if ( p.existingPageIndex != q.existingPageIndex || p.pageWidthInches != q.pageWidthInches ||
               p.pageHeightInches != q.pageHeightInches )
          {
            return false;
          }
        }
      }

      return true;
    }
  }

  /// <summary>
  /// Controls placing several source pages on one sheet, either as a grid or as a booklet, with
  /// spacing, an optional frame, and a page-number watermark.
  /// </summary>
  public class Tp_PagesCollage : Tp_Base
  {
    public const uint defaultFrameRectColor = 0xFF000000;

    public bool enabled;
    public bool startNextDocOnNewSheet = true;

    public decimal horSpace = 0.5M;
    public decimal verSpace = 0.5M;

    public bool drawFrameRect = true;
    public uint frameRectColor = defaultFrameRectColor;

    /// <summary>
    /// Defaults to the source page number template; Get restores this template whenever the stored
    /// one is null or empty.
    /// </summary>
    public Tp_TextWatermark printTextWatermark = new Tp_TextWatermark {
      template = "{SrcFilePageNo}"
    };

    public bool bookletMode;
    public int horPagesOnTheSheet = 1;
    public int verPagesOnTheSheet = 1;
    public BookletBinding bookletBinding;

    #region Deserialization ( Get ) / Serialization ( Set )

    public static Tp_PagesCollage FromIni( IniFile ini, string section, string entryNamePrefix )
    {
      var rv = new Tp_PagesCollage();
      rv.Get( ini, section, entryNamePrefix );
      return rv;
    }

    #endregion

    /// <summary>
    /// Goes through Assign so that the watermark is cloned rather than shared.
    /// </summary>
    public Tp_PagesCollage Clone()
    {
      var rv = new Tp_PagesCollage();
      rv.Assign( this );
      return rv;
    }

    /// <summary>
    /// rhs is not null-checked. The watermark is cloned so that edits to one copy's watermark do
    /// not reach the other.
    /// </summary>
    public virtual void Assign( Tp_PagesCollage rhs )
    {
      this.enabled = rhs.enabled;
      this.startNextDocOnNewSheet = rhs.startNextDocOnNewSheet;
      this.horSpace = rhs.horSpace;
      this.verSpace = rhs.verSpace;
      this.drawFrameRect = rhs.drawFrameRect;
      this.frameRectColor = rhs.frameRectColor;
      this.printTextWatermark = rhs.printTextWatermark.Clone();
      this.bookletMode = rhs.bookletMode;
      this.horPagesOnTheSheet = rhs.horPagesOnTheSheet;
      this.verPagesOnTheSheet = rhs.verPagesOnTheSheet;
      this.bookletBinding = rhs.bookletBinding;
    }

    public override void Get( IniFile ini, string section, string entryNamePrefix )
    {
      enabled = ini.GetBool( section, entryNamePrefix + "Enabled", false );
      startNextDocOnNewSheet = ini.GetBool( section, entryNamePrefix + "StartNextDocOnNewSheet", true );
      horSpace = ini.GetDecimal( section, entryNamePrefix + "HorSpace", 0.5M );
      verSpace = ini.GetDecimal( section, entryNamePrefix + "VerSpace", 0.5M );
      drawFrameRect = ini.GetBool( section, entryNamePrefix + "DrawFrameRect", true );
      frameRectColor = ini.GetUInt( section, entryNamePrefix + "FrameRectColor", defaultFrameRectColor );
      // The watermark's own keys are nested under this prefix followed by "TextWatermark.".
      printTextWatermark.Get( ini, section, entryNamePrefix + "TextWatermark." );
      if ( printTextWatermark.template.IsNullOrEmpty() )
      {
        printTextWatermark.template = "{SrcFilePageNo}";
      }

      bookletMode = ini.GetBool( section, entryNamePrefix + "BookletMode", false );
      horPagesOnTheSheet = ini.GetInt( section, entryNamePrefix + "HorPagesOnTheSheet", 1 );
      verPagesOnTheSheet = ini.GetInt( section, entryNamePrefix + "VerPagesOnTheSheet", 1 );
      bookletBinding = (BookletBinding)ini.GetInt( section, entryNamePrefix + "BookletBinding", (int)BookletBinding.Left );
    }

    public override void Set( IniFile ini, string section, string entryNamePrefix )
    {
      ini.SetBool( section, entryNamePrefix + "Enabled", enabled);
      ini.SetBool( section, entryNamePrefix + "StartNextDocOnNewSheet", startNextDocOnNewSheet );
      ini.SetDecimal( section, entryNamePrefix + "HorSpace", horSpace );
      ini.SetDecimal( section, entryNamePrefix + "VerSpace", verSpace );
      ini.SetBool( section, entryNamePrefix + "DrawFrameRect", drawFrameRect );
      // The color is written as eight hexadecimal digits.
      ini.SetUInt( section, entryNamePrefix + "FrameRectColor", frameRectColor,format: "{0:X8}" );
      printTextWatermark.Set( ini, section, entryNamePrefix + "TextWatermark." );
      ini.SetBool( section, entryNamePrefix + "BookletMode", bookletMode );
      ini.SetInt( section, entryNamePrefix + "HorPagesOnTheSheet", horPagesOnTheSheet );
      ini.SetInt( section, entryNamePrefix + "VerPagesOnTheSheet", verPagesOnTheSheet );
      ini.SetInt( section, entryNamePrefix + "BookletBinding", (int)bookletBinding );
    }

    public virtual bool Equals( in Tp_PagesCollage rhs ) =>
      ( rhs != null &&
          this.enabled == rhs.enabled &&
          this.startNextDocOnNewSheet == rhs.startNextDocOnNewSheet &&
          this.horSpace == rhs.horSpace &&
          this.verSpace == rhs.verSpace &&
          this.drawFrameRect == rhs.drawFrameRect &&
          this.frameRectColor == rhs.frameRectColor &&
          this.printTextWatermark.Equals( rhs.printTextWatermark ) &&
          this.bookletMode == rhs.bookletMode &&
          this.horPagesOnTheSheet == rhs.horPagesOnTheSheet &&
          this.verPagesOnTheSheet == rhs.verPagesOnTheSheet &&
          this.bookletBinding == rhs.bookletBinding
      );

    /// <summary>
    /// Disabled wins over booklet mode, and booklet mode wins over the grid size; for example,
    /// enabled with 2 across and 3 down gives "2 x 3".
    /// </summary>
    public override string ToString() =>
      ( !enabled )
      ? "Do not rearrange pages"
      : ( bookletMode )
      ? "Booklet"
      : $"{horPagesOnTheSheet} x {verPagesOnTheSheet}";


    public enum BookletBinding
    {
      Left = 0, Right = 1
    }
  }

  /// <summary>
  /// Target page size, units, fit mode, alignment, resolution, scaling filter and fill color for
  /// rescaling pages.
  /// </summary>
  public class Tp_Scale : Tp_Base
  {
    public const uint defaultFillColor = 0xFFFFFFFF;

    /// <summary>
    /// def_units and def_fitMode are only fallbacks that Get uses when Units or FitMode is absent,
    /// so they must be set before Get is called to have any effect.
    /// </summary>
    public Measurement.LengthUnit def_units;
    public decimal width;
    public decimal height;
    public Measurement.LengthUnit units;
    public Position fitAlign;
    public FitMode def_fitMode = FitMode.None_or_Stretch;
    public bool nozoom = false;
    public string pageRange = "all";
    public decimal dpi = 96.0M;
    public FitMode fitMode = FitMode.None_or_Stretch;
    public ScaleType scaleType = ScaleType.Bilinear;
    public uint fillColor = defaultFillColor;

    /// <summary>
    /// Both sides must be at least 1 in the chosen units; for example, width 0.5 and height 10
    /// gives false.
    /// </summary>
    public bool IsDataFilled { get => width >= 1.0M && height >= 1.0M; }

    /// <summary>
    /// Because a fresh object is used, the fallbacks for Units and FitMode are the enums' zero
    /// value and FitMode.None_or_Stretch.
    /// </summary>
    public static Tp_Scale FromIni( IniFile ini, string section )
    {
      var rv = new Tp_Scale();
      rv.Get( ini, section );
      return rv;
    }

    /// <summary>
    /// Copies the fallback fields as well, so a later Get on the target falls back the same way as
    /// on rhs.
    /// </summary>
    public virtual void Assign( Tp_Scale rhs )
    {
      this.pageRange = rhs.pageRange;
      this.width = rhs.width;
      this.height = rhs.height;
      this.dpi = rhs.dpi;
      this.units = rhs.units;
      this.fitMode = rhs.fitMode;
      this.fitAlign = rhs.fitAlign;
      this.nozoom = rhs.nozoom;
      this.scaleType = rhs.scaleType;
      this.fillColor = rhs.fillColor;

      this.def_units = rhs.def_units;
      this.def_fitMode = rhs.def_fitMode;
    }

    /// <summary>
    /// Key names are fixed and entryNamePrefix is ignored, so only one such object fits in a
    /// section.
    /// </summary>
    public override void Get( IniFile ini, string section, string entryNamePrefix = "" )
    {
      pageRange = ini.GetString( section, "PageRange", "all" );
      fitMode = (FitMode)ini.GetInt( section, "FitMode", (int)def_fitMode );
      // Width and height are stored as values 0 and 1 of the single key "Size".
      width = ini.GetDecimal( section, "Size", 0M, 0 );
      height = ini.GetDecimal( section, "Size", 0M, 1 );
      dpi = ini.GetDecimal( section, "Dpi", 96.0M );
      // The resolution has a floor of 54 on both read and write; a stored 40 becomes 54, while 96
      // stays unchanged.
      if ( dpi < 54.0M )
      {
        dpi = 54.0M;
      }

      units = (Measurement.LengthUnit)ini.GetInt( section, "Units", (int)def_units );
      nozoom = ini.GetBool( section, "Nozoom", false );
      scaleType = (ScaleType)ini.GetInt( section, "ScaleType", (int)ScaleType.Bilinear );
      fitAlign = (Position)ini.GetInt( section, "FitAlign", (int)Position.sub );
      fillColor = ini.GetUInt( section, "FillColor", defaultFillColor );
    }

    public override void Set( IniFile ini, string section, string entryNamePrefix = "" )
    {
      ini.SetString( section, "PageRange", pageRange );
      ini.SetInt( section, "FitMode", (int)fitMode );
      ini.SetDecimal( section, "Size", width, 0 );
      ini.SetDecimal( section, "Size", height, 1 );
      ini.SetDecimal( section, "Dpi", ( dpi < 54.0M ) ? 54.0M : dpi );
      ini.SetInt( section, "Units", (int)units );
      ini.SetBool( section, "Nozoom", nozoom );
      ini.SetInt( section, "ScaleType", (int)scaleType );
      ini.SetInt( section, "FitAlign", (int)fitAlign );
      ini.SetUInt( section, "FillColor", fillColor, format: "{0:X8}" );
    }
  }

  /// <summary>
  /// Credential fields for a mail client, chosen by the authentication kind.
  /// </summary>
  public class AuthenticationData
  {
    /// <summary>
    /// How a mail client signs in; the numbers are the engine's (Login 4, OAuth20 10, None -1).
    /// </summary>
    public enum Authentication { DefaultCredentials = 0, NoAuth = -1, UserNameAndPassword = 4, OAuth20 = 10 }

    public Authentication authentication;
    public string userName;
    public string password;
    public string clientId;
    public string clientSecretValue;
    public string tenantId;
  }

  /// <summary>
  /// Mail server connection, sender and recipient addresses, and message content. Subclasses can
  /// override the Def_ properties to change the defaults that Get uses for subject, body and
  /// person.
  /// </summary>
  public class Tp_SMTPServerSettings : AuthenticationData
  {
    public virtual string Def_Subject { get => "Subject"; }
    public virtual string Def_Body { get => "Mail body"; }
    public virtual string Def_Person { get => ""; }

    public const int DefaultPort = 25;
    public const int AlternativeExplicitSslPort = 587;
    public const int DefaultImplicitSslPort = 465;

    public const int DefaultTimeout = 1; // 1s.

    public string server;
    public int port; // Def: 25
    public SslMode sslMode; // Def: auto
    public decimal timeout; // Def: 1s.

    public string fromAddress;
    public string toAddress;
    public string replyToAddress;

    public string person;

    public string subject;
    public string body;
    public bool bodyInTextFormat;
    public string body_textOrHtmlFilepath;

    /// <summary>
    /// Server, sender and recipient must all be non-empty for the settings to count as usable; port
    /// and credentials are not checked.
    /// </summary>
    public bool IsDataFilled { get => !server.IsNullOrEmpty() && !fromAddress.IsNullOrEmpty() && !toAddress.IsNullOrEmpty(); }

    public static Tp_SMTPServerSettings FromIni( IniFile ini, string section )
    {
      var rv = new Tp_SMTPServerSettings();
      rv.Get( ini, section );
      return rv;
    }

    public virtual Tp_SMTPServerSettings Clone()
    {
      var rv = new Tp_SMTPServerSettings();
      rv.Assign( this );
      return rv;
    }

    /// <summary>
    /// rhs is not null-checked.
    /// </summary>
    public virtual void Assign( Tp_SMTPServerSettings rhs )
    {
      this.server = rhs.server;
      this.port = rhs.port;
      this.userName = rhs.userName;
      this.password = rhs.password;
      this.person = rhs.person;
      this.fromAddress = rhs.fromAddress;
      this.toAddress = rhs.toAddress;
      this.replyToAddress = rhs.replyToAddress;
      this.subject = rhs.subject;
      this.body = rhs.body;
      this.bodyInTextFormat = rhs.bodyInTextFormat;
      this.body_textOrHtmlFilepath = rhs.body_textOrHtmlFilepath;
      this.sslMode = rhs.sslMode;
      this.timeout = rhs.timeout;
      this.authentication = rhs.authentication;
    }

    public virtual void Get( IniFile ini, string section )
    {
      server = ini.GetString( section, "Server", "" );
      port = ini.GetInt( section, "Port", DefaultPort );
      sslMode = (SslMode)ini.GetInt( section, "SslMode", (int)SslMode.Auto );
      timeout = ini.GetDecimal( section, "Timeout", DefaultTimeout ); // 1s.
      authentication = (Authentication)ini.GetInt( section, "Authentication", (int)Authentication.DefaultCredentials );
      userName = ini.GetString( section, "UserName", "" );
      // The password is read with GetPackedString and written with SetEncodedString, so it does
      // not pass through the plain string methods used for the other keys.
      password = ini.GetPackedString( section, "Password", "" );
      person = ini.GetString( section, "Person", Def_Person );
      fromAddress = ini.GetString( section, "FromAddress", "" );
      toAddress = ini.GetString( section, "ToAddress", "" );
      replyToAddress = ini.GetString( section, "ReplyToAddress", "" );
      subject = ini.GetString( section, "Subject", Def_Subject );
      body = ini.GetString( section, "Body", Def_Body );
      bodyInTextFormat = ini.GetBool( section, "BodyInTextFormat", true );
      body_textOrHtmlFilepath = ini.GetString( section, "Body_TextOrHtmlFilepath", null );
    }

    public virtual void Set( IniFile ini, string section )
    {
      ini.SetString( section, "Server", server );
      ini.SetInt( section, "Port", port );
      ini.SetInt( section, "SslMode", (int)sslMode );
      ini.SetDecimal( section, "Timeout", timeout ); // 1s.
      ini.SetInt( section, "Authentication", (int)authentication );
      ini.SetString( section, "UserName", userName );
      ini.SetEncodedString( section, "Password", password );
      ini.SetString( section, "Person", person );
      ini.SetString( section, "FromAddress", fromAddress );
      ini.SetString( section, "ToAddress", toAddress );
      ini.SetString( section, "ReplyToAddress", replyToAddress );
      ini.SetString( section, "Subject", subject );
      ini.SetString( section, "Body", body );
      ini.SetBool( section, "BodyInTextFormat", bodyInTextFormat );
      ini.SetString( section, "Body_TextOrHtmlFilepath", body_textOrHtmlFilepath );
    }

    /// <summary>
    /// Only Auto is resolved, using the port: 25 or 587 gives Explicit, and any other port, such as
    /// 465 or 2525, gives Implicit. Any other mode is returned as set.
    /// </summary>
    public SslMode ResolveAutoSsl()
    {
      if ( sslMode == SslMode.Auto )
      {
        switch ( port )
        {
          case DefaultPort:
          case AlternativeExplicitSslPort:
            return SslMode.Explicit;

          default:
            return SslMode.Implicit;
        }
      }

      return sslMode;
    }
  }
}
