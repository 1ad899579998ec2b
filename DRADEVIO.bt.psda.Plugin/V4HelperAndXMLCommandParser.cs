/*
 * Builds, sends and parses XML command messages that two processes exchange over named pipes, and
 * derives per-user pipe and mutex names. V4CommandHelper stamps an XMLCommandParser with the
 * protocol header, an incrementing sequence ID and optionally an Action argument. It serializes
 * the parser into a MemoryStream, hands that to PipeClient.ExecuteCommand, then parses the reply
 * back into the same parser. On the server side, SendResponse optionally adds a Result argument
 * and writes the parser to PipeServer. XMLCommandParser keeps the header fields plus a dictionary
 * of typed arguments; WriteToXML emits a Protocol/Command document whose child elements each carry
 * a type attribute, and ReadFromXML accepts that same layout. GetActionState probes a named mutex
 * to tell whether an action is running, idle or busy.
 */
using System;
using System.Collections;
using System.Collections.Specialized;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Xml;

namespace DRADEVIO.bt.psda.Plugin
{
  //--------------------------------------------------------------------
  public class V4CommandHelper
  {
    /// <summary>
    /// Sequence counter for this helper; it starts at 1 and each InitXmlCommandParser call hands
    /// out the current value and then advances it, so successive messages get 1, 2, 3 and so on.
    /// </summary>
    private int m_nSequenceID;

    public V4CommandHelper()
    {
      m_nSequenceID = 1;
    }

    // 通知コマンド送信処理
    public bool SendNotifyCommand( PipeClient pipeClient,
      V4Action v4Action,
      NotificationID notificationID,
      ref int nResult )
    {
      MemoryStream sendStream    = new MemoryStream();
      MemoryStream receiveStream = new MemoryStream();

      XMLCommandParser xmlCommandParser = new XMLCommandParser();

      // The streams and parser are created before this check; a null pipeClient throws
      // ArgumentNullException, while v4Action and notificationID are not validated.
      if( pipeClient==null )
        {
          throw new System.ArgumentNullException();
        }

      // Execute notify command.
      this.InitXmlCommandParser( xmlCommandParser, v4Action );
      // Set after InitXmlCommandParser because that method leaves CommandName alone but clears
      // Arguments, so NotificationID has to be added after the call.
      xmlCommandParser.CommandName = "OnNotifyMessage";
      // Stored as a boxed int so WriteToXML emits it with type Int32.
      xmlCommandParser.Arguments.Add( "NotificationID", (int)notificationID );
      xmlCommandParser.WriteToXML( sendStream );

      // When the pipe call fails, the method returns false and nResult keeps its incoming value.
      if( !pipeClient.ExecuteCommand( sendStream, receiveStream ) )
        {
          return false;
        }

      // The reply overwrites every header field and argument of this parser. A reply with no
      // Result argument makes the unboxing below throw NullReferenceException; a non-Int32 Result
      // throws InvalidCastException.
      xmlCommandParser.ReadFromXML( receiveStream );
      nResult = (int)xmlCommandParser.Arguments["Result"];

      return true;
    }

    // パイプクライアントが受信したコマンドを実行する
    public bool ExecuteCommand( PipeClient pipeClient,
      XMLCommandParser xmlCommandParser )
    {
      // The caller prepares the parser beforehand, for example with InitXmlCommandParser; on
      // success the same object holds the parsed reply.
      MemoryStream sendStream    = new MemoryStream();
      MemoryStream receiveStream = new MemoryStream();

      if( pipeClient==null || xmlCommandParser==null )
        {
          throw new System.ArgumentNullException();
        }

      // Execute command.
      xmlCommandParser.WriteToXML( sendStream );

      if( !pipeClient.ExecuteCommand( sendStream, receiveStream ) )
        {
          return false;
        }

      // ReadFromXML resets the parser before parsing, so the request's values do not survive here;
      // its bool result is not passed on to the caller.
      xmlCommandParser.ReadFromXML( receiveStream );

      return true;
    }

    // パイプサーバが受信したコマンドを各スレッドのコールバック処理に引き継がれ
    // 処理された結果をパイプクライアントへ送信
    public bool SendResponse( PipeServer pipeServer,
      XMLCommandParser xmlCommandParser )
    {
      // Writes the parser exactly as it stands, with no header changes, so the response carries
      // whatever CommandName, SequenceID and Arguments the parser already holds.
      MemoryStream sendStream = new MemoryStream();

      if( pipeServer==null || xmlCommandParser==null )
        {
          throw new System.ArgumentNullException();
        }

      xmlCommandParser.WriteToXML( sendStream );

      return pipeServer.SendResponse( sendStream );
    }

    public bool SendResponse( PipeServer pipeServer,
      XMLCommandParser xmlCommandParser,
      int nResult )
    {
      // A null parser fails here with NullReferenceException, before the inner overload's null
      // check. If a Result argument is already present, HybridDictionary.Add throws
      // ArgumentException.
      xmlCommandParser.Arguments.Add( "Result", nResult );

      return SendResponse( pipeServer, xmlCommandParser );
    }

    public bool SendResponse( PipeServer pipeServer,
      XMLCommandParser xmlCommandParser,
      bool bResult )
    {
      // The bool is boxed, so the response carries it with type Boolean.
      xmlCommandParser.Arguments.Add( "Result", bResult );

      return SendResponse( pipeServer, xmlCommandParser );
    }

    // XmlCommandParserの初期化
    public void InitXmlCommandParser( XMLCommandParser xmlCommandParser )
    {
      if( xmlCommandParser==null )
      {
        throw new System.ArgumentNullException();
      }

      // These header values are the same ones IsRightCommand requires.
      xmlCommandParser.ProtocolName = "PSDAv4";
      xmlCommandParser.Version      = "1.0";
      // Post-increment: the parser gets the current counter value. A caller that wants to match
      // the reply with the three-argument IsRightCommand should read SequenceID after this call.
      xmlCommandParser.SequenceID   = m_nSequenceID++;

      // Clearing the arguments lets one parser be reused for several messages without leftovers
      // from an earlier read or write.
      xmlCommandParser.Arguments.Clear();
    }

    public void InitXmlCommandParser( XMLCommandParser xmlCommandParser,
      V4Action v4Action )
    {
      if( xmlCommandParser == null )
      {
        throw new System.ArgumentNullException();
      }

      // Action is added after the base initialization because that initialization clears
      // Arguments.
      InitXmlCommandParser( xmlCommandParser );
      xmlCommandParser.Arguments.Add( "Action", (int)v4Action );
    }

    // XmlCommandParserの正当性チェック
    public bool IsRightCommand( XMLCommandParser xmlCommandParser )
    {
      if( xmlCommandParser==null )
      {
        throw new System.ArgumentNullException();
      }

      // Exact, case-sensitive comparison; a null header from a failed read does not match.
      if( xmlCommandParser.ProtocolName!="PSDAv4" )
      {
        return false;
      }

      if( xmlCommandParser.Version!="1.0" )
      {
        return false;
      }

      return true;
    }

    public bool IsRightCommand( XMLCommandParser xmlCommandParser,
      V4Action v4Action )
    {
      if( xmlCommandParser==null )
      {
        throw new System.ArgumentNullException();
      }

      if( !IsRightCommand( xmlCommandParser ) )
      {
        return false;
      }

      // A missing Action argument unboxes null and throws NullReferenceException instead of
      // returning false.
      if( (int)xmlCommandParser.Arguments["Action"]!=(int)v4Action )
      {
        return false;
      }

      return true;
    }

    public bool IsRightCommand( XMLCommandParser xmlCommandParser,
      V4Action v4Action,
      int nSequenceID )
    {
      if( xmlCommandParser==null )
      {
        throw new System.ArgumentNullException();
      }

      if( !IsRightCommand( xmlCommandParser, v4Action ) )
      {
        return false;
      }

      // Compared with the id attribute that ReadFromXML parsed into SequenceID.
      if( xmlCommandParser.SequenceID!=nSequenceID )
      {
        return false;
      }

      return true;
    }

    /// <summary>
    /// Returns the 16-byte MD5 digest of the UTF-8 bytes of strDest; a null string throws from
    /// GetBytes.
    /// </summary>
    public static byte[] GetHashByte( string strDest )
    {
      MD5 md5 = new MD5CryptoServiceProvider();
      Encoding enc = Encoding.UTF8;

      byte[] result = md5.ComputeHash( enc.GetBytes( strDest ) );

      return result;
    }

    public static string V4ActionToString( V4Action v4Action )
    {
      string strAction;

      // Any value outside the seven listed members, for example (V4Action)7, throws
      // ArgumentException. For listed members the result equals the enum member name.
      switch( v4Action )
      {
        case V4Action.LMUExport:          strAction = "LMUExport";          break;
        case V4Action.LMUFileOpen:        strAction = "LMUFileOpen";        break;
        case V4Action.LMUPeriodicalRecv:  strAction = "LMUPeriodicalRecv";  break;
        case V4Action.LMURecv:            strAction = "LMURecv";            break;
        case V4Action.LMUSelectedRecv:    strAction = "LMUSelectedRecv";    break;
        case V4Action.LMUViewer:          strAction = "LMUViewer";          break;
        case V4Action.LMUOption:          strAction = "LMUOption";          break;
        default: throw new System.ArgumentException();
      }

      return strAction;
    }

    public static V4Action StringToV4Action( string sActionID )
    {
      V4Action v4Action;

      // Matching is exact and case-sensitive; null or unknown text falls to default and throws
      // ArgumentException.
      switch( sActionID )
      {
        case "LMUExport":           v4Action = V4Action.LMUExport;          break;
        case "LMUFileOpen":         v4Action = V4Action.LMUFileOpen;        break;
        case "LMUPeriodicalRecv":   v4Action = V4Action.LMUPeriodicalRecv;  break;
        case "LMURecv":             v4Action = V4Action.LMURecv;            break;
        case "LMUSelectedRecv":     v4Action = V4Action.LMUSelectedRecv;    break;
        case "LMUViewer":           v4Action = V4Action.LMUViewer;          break;
        case "LMUOption":           v4Action = V4Action.LMUOption;          break;
        default: throw new System.ArgumentException();
      }

      return v4Action;
    }

    /// <summary>
    /// The domain and user name are part of the pipe name, so each user account gets its own pipe;
    /// the A and B names differ only in their last segment.
    /// </summary>
    public static string GetPipeNameA()
    {
      // 大文字、小文字の区別はされない。
      // 7文字以上64文字未満でなければならない。
      string pipeName = string.Format( "{0}-{1}-{2}-{3}",
                                       "\\\\.\\pipe\\weltarel-psda-v4",
                                       System.Environment.UserDomainName,
                                       System.Environment.UserName,
                                       "lmuA" );

      return pipeName;
    }

    public static  string GetPipeNameB()
    {
      // 大文字、小文字の区別はされない。
      // 7文字以上64文字未満でなければならない。
      string pipeName = string.Format( "{0}-{1}-{2}-{3}",
                                       "\\\\.\\pipe\\weltarel-psda-v4",
                                       System.Environment.UserDomainName,
                                       System.Environment.UserName,
                                       "lmuB" );

      return pipeName;
    }

    /// <summary>
    /// Produces one mutex name per action per user, ending in the action's enum name, for example
    /// "-LMURecv"; GetActionState depends on this exact name.
    /// </summary>
    public static  string GetMutexName( V4Action v4Action )
    {
      // 大文字、小文字の区別はされない。
      string mutexName = string.Format( "{0}-{1}-{2}-{3}",
                                       "weltarel-psda-v4",
                                       System.Environment.UserDomainName,
                                       System.Environment.UserName,
                                       v4Action.ToString() );

      return mutexName;
    }

    /// <summary>
    /// Opens the action's existing mutex. No such mutex gives NotExecuted, failing to acquire it
    /// within 10 ms gives Busy, and acquiring then releasing it gives Idle.
    /// </summary>
    public static ActionState GetActionState( V4Action v4Action )
    {
      Mutex mutex = null;
      string mutexName = GetMutexName( v4Action );

      try
      {
        // The using block disposes the handle on every return path, including the Busy return.
        using( mutex = Mutex.OpenExisting( mutexName ) )
        {
          if( mutex.WaitOne( 10, false ) == false)
          {
            return ActionState.Busy;
          }

          // Released at once, so the probe holds the mutex only briefly.
          mutex.ReleaseMutex();
        }
      }
      catch( WaitHandleCannotBeOpenedException )
      {
        return ActionState.NotExecuted;
      }

      return ActionState.Idle;
    }
  };
  //--------------------------------------------------------------------
  public class XMLCommandParser
  {
    /// <summary>
    /// Header fields: null or 0 until set, and reset to those values at the start of each
    /// ReadFromXML.
    /// </summary>
    private string m_sProtocolName;
    private string m_sVersion;
    private string m_sCommandName;
    private int    m_nSequenceID;

    /// <summary>
    /// Argument names map to boxed values; the names become XML element names, and Add rejects a
    /// name that is already present.
    /// </summary>
    private HybridDictionary m_Dic;

    #region Publicプロパティ
    public System.String ProtocolName
    {
      get
      {
        return m_sProtocolName;
      }
      set
      {
        m_sProtocolName = value;
      }
    }

    public System.String Version
    {
      get
      {
        return m_sVersion;
      }
      set
      {
        m_sVersion = value;
      }
    }

    public System.String CommandName
    {
      get
      {
        return m_sCommandName;
      }
      set
      {
        m_sCommandName = value;
      }
    }

    public System.Int32 SequenceID
    {
      get
      {
        return m_nSequenceID;
      }
      set
      {
        m_nSequenceID = value;
      }
    }

    /// <summary>
    /// Get-only: the same dictionary instance is used for the whole lifetime and is cleared in
    /// place.
    /// </summary>
    public HybridDictionary Arguments
    {
      get
      {
        return m_Dic;
      }
    }
    #endregion

    #region Publicメソッド
    public XMLCommandParser()
    {
      m_Dic = new HybridDictionary();
    }

    /// <summary>
    /// Expects an XML declaration, then Protocol with name and version, then Command with name and
    /// id, then typed argument elements up to the closing Protocol tag. On the first deviation it
    /// returns false and leaves whatever fields were read up to that point.
    /// </summary>
    public bool ReadFromXML( Stream xmlStream )
    {
      if( xmlStream==null )
        {
          throw new System.ArgumentNullException();
        }

      // The reset happens first, so a failed read leaves no values from an earlier message.
      m_sProtocolName = null;
      m_sVersion = null;
      m_sCommandName = null;
      m_nSequenceID = 0;
      m_Dic.Clear();

      XmlReader reader = XmlReader.Create( xmlStream );

      // WhitespaceをSkip
      while( reader.Read() )
      {
        // An empty stream ends this loop with NodeType None, and the method returns false at the
        // next check.
        if( reader.NodeType != XmlNodeType.Whitespace ) break;
      }

      if( reader.NodeType != XmlNodeType.XmlDeclaration )
      {
        return false;
      }

      // WhitespaceをSkip
      while( reader.Read() && reader.NodeType == XmlNodeType.Whitespace );

      if( reader.NodeType != XmlNodeType.Element )
      {
        return false;
      }

      if( reader.Name != "Protocol" )
      {
        return false;
      }

      m_sProtocolName = reader.GetAttribute( "name" );

      if( m_sProtocolName == null )
      {
        return false;
      }

      m_sVersion = reader.GetAttribute( "version" );

      if( m_sVersion == null )
      {
        return false;
      }

      // WhitespaceをSkip
      while( reader.Read() && reader.NodeType == XmlNodeType.Whitespace );

      if( reader.NodeType != XmlNodeType.Element )
      {
        return false;
      }

      if( reader.Name != "Command" )
      {
        return false;
      }

      m_sCommandName = reader.GetAttribute( "name" );

      if( m_sCommandName == null )
      {
        return false;
      }

      string sSequenceID = reader.GetAttribute( "id" );

      if( sSequenceID == null )
      {
        return false;
      }

      // A non-numeric or out-of-range id throws FormatException or OverflowException rather than
      // returning false.
      m_nSequenceID = Convert.ToInt32( sSequenceID );

      // WhitespaceをSkip
      while( reader.Read() && reader.NodeType == XmlNodeType.Whitespace );

      // Arguments are read until the closing Protocol tag. Each Element branch uses a
      // ReadElementContentAs call, which already moves the reader past the element onto the next
      // node; only other nodes go through the whitespace skip below.
      while( reader.NodeType != XmlNodeType.EndElement ||
             reader.Name != "Protocol" )
      {
        // The element name becomes the dictionary key; a repeated argument name makes m_Dic.Add
        // throw ArgumentException.
        if( reader.NodeType == XmlNodeType.Element )
        {
          string name = reader.Name;
          // Elements without a type attribute, and types outside the six cases below, make the
          // read return false.
          string type = reader.GetAttribute( "type" );

          if( type == null )
          {
            return false;
          }

          object obj;

          switch( type )
          {
            case "String":
              obj = reader.ReadElementContentAsString();
              m_Dic.Add( name, obj );
              break;
            case "Int32":
              obj = reader.ReadElementContentAsInt();
              m_Dic.Add( name, obj );
              break;
            case "Boolean":
              obj = reader.ReadElementContentAsBoolean();
              m_Dic.Add( name, obj );
              break;
            case "Double":
              obj = reader.ReadElementContentAsDouble();
              m_Dic.Add( name, obj );
              break;
            case "DateTime":
              // Parses the xs:dateTime text that WriteToXML produces for DateTime values.
              obj = reader.ReadElementContentAsDateTime();
              m_Dic.Add( name, obj );
              break;
            case "Base64":
              // Text that is not valid Base64 makes Convert.FromBase64String throw
              // FormatException.
              string sBase64s = reader.ReadElementContentAsString();
              Byte[] base64 = Convert.FromBase64String( sBase64s );
              m_Dic.Add( name, base64 );
              break;
            default:
              return false;
          }
          continue;
        }

        // WhitespaceをSkip
        while( reader.Read() && reader.NodeType == XmlNodeType.Whitespace );
      }

      // Parsing stops at the closing Protocol tag, so the trailing zero byte written by WriteToXML
      // is never requested; default reader settings leave the caller's stream open.
      reader.Close();

      return true;
    }

    /// <summary>
    /// Writes the header and every argument whose key is a string and whose value is one of the six
    /// supported types; other entries produce no element.
    /// </summary>
    public bool WriteToXML( Stream xmlStream )
    {
      if( xmlStream==null )
        {
          throw new System.ArgumentNullException();
        }

      XmlWriterSettings settings = new XmlWriterSettings();
      settings.Indent = true;

      XmlWriter writer = XmlWriter.Create( xmlStream, settings );

      writer.WriteStartDocument();

      writer.WriteStartElement( "Protocol" );

      writer.WriteStartAttribute( "name" );
      writer.WriteValue( m_sProtocolName );
      writer.WriteEndAttribute();

      writer.WriteStartAttribute( "version" );
      writer.WriteValue( m_sVersion );
      writer.WriteEndAttribute();

      writer.WriteStartElement( "Command" );

      writer.WriteStartAttribute( "name" );
      writer.WriteValue( m_sCommandName );
      writer.WriteEndAttribute();

      writer.WriteStartAttribute( "id" );
      writer.WriteValue( m_nSequenceID );
      writer.WriteEndAttribute();

      // For example, an Int32 argument named Action with value 3 becomes <Action
      // type="Int32">3</Action>, which ReadFromXML turns back into a boxed int.
      foreach( DictionaryEntry entry in m_Dic )
      {
        string key = entry.Key as string;

        if( key != null )
        {
          // A null value is not a string, and the GetType call below then throws
          // NullReferenceException.
          string strValue = entry.Value as string;

          if( strValue != null )
          {
            writer.WriteStartElement( key );

            writer.WriteStartAttribute( "type" );
            writer.WriteValue( "String" );
            writer.WriteEndAttribute();

            writer.WriteValue( strValue );
            writer.WriteEndElement();
            continue;
          }

          // Types are matched by exact full name, so only the exact types listed here are written;
          // a long or float value, for instance, is skipped.
          if( entry.Value.GetType().FullName == "System.Int32" )
          {
            writer.WriteStartElement( key );

            writer.WriteStartAttribute( "type" );
            writer.WriteValue( "Int32" );
            writer.WriteEndAttribute();

            writer.WriteValue( ( System.Int32 )entry.Value );
            writer.WriteEndElement();
            continue;
          }

          if( entry.Value.GetType().FullName == "System.Boolean" )
          {
            writer.WriteStartElement( key );

            writer.WriteStartAttribute( "type" );
            writer.WriteValue( "Boolean" );
            writer.WriteEndAttribute();

            writer.WriteValue( ( System.Boolean )entry.Value );
            writer.WriteEndElement();
            continue;
          }

          if( entry.Value.GetType().FullName == "System.Double" )
          {
            writer.WriteStartElement( key );

            writer.WriteStartAttribute( "type" );
            writer.WriteValue( "Double" );
            writer.WriteEndAttribute();

            writer.WriteValue( ( System.Double )entry.Value );
            writer.WriteEndElement();
            continue;
          }

          if( entry.Value.GetType().FullName == "System.DateTime" )
          {
            writer.WriteStartElement( key );

            writer.WriteStartAttribute( "type" );
            writer.WriteValue( "DateTime" );
            writer.WriteEndAttribute();

            writer.WriteValue( ( System.DateTime )entry.Value );
            writer.WriteEndElement();
            continue;
          }

          Byte[] base64 = entry.Value as Byte[];

          if( base64 != null )
          {
            writer.WriteStartElement( key );

            writer.WriteStartAttribute( "type" );
            writer.WriteValue( "Base64" );
            writer.WriteEndAttribute();

            // Written as Base64 text, which ReadFromXML decodes with Convert.FromBase64String.
            writer.WriteBase64( base64, 0, base64.Length );
            writer.WriteEndElement();
            continue;
          }
        }
      }

      // The first call closes Command and the second closes Protocol.
      writer.WriteEndElement();

      writer.WriteEndElement();

      writer.WriteEndDocument();

      // Close flushes the writer; default settings leave the stream open, so the byte below can
      // still be appended after the XML.
      writer.Close();

      // 末尾に0x00(NULL)を付与する
      xmlStream.WriteByte( 0x00 );

      return true;
    }
    #endregion
  };
  //--------------------------------------------------------------------
  #region Enum
  public enum ExecuteError
  {
    Success = 0,
    /// <summary>
    /// The members after this one count up from 20, so InvalidArgument is 21 and
    /// FailedNotifyExecute is 39.
    /// </summary>
    InvalidArgumentCount = 20,
    InvalidArgument,
    OwnGenNotMatch,
    RequiredDllNotExist,
    FailedLoadErrInfo,
    FailedMemoryAlloc,
    FailedInitAppData,
    FailedLoadAppDataSettings,
    InvalidUserPrivilege,
    OverlapExecution,
    FailedInitDocTemplate,
    FailedProcessShellCommand,
    FailedInitTargetManager,
    FailedInitOpeLock,
    FailedCreatePipeB,
    FailedStartServer,
    FailedOpenPipeA,
    FailedGetProcessId,
    FailedGetProcess,
    FailedNotifyExecute,

    /// <summary>
    /// Numbering restarts at 60: FailedCreateMutex is 61, and so on up to
    /// FailedExecutePeriodicalRecv at 68.
    /// </summary>
    TimeoutOnNotifyMessage = 60,
    FailedCreateMutex,
    FailedGetDeviceCount,
    DeviceCountZero,
    FailedGetDeviceInfo,
    FailedSetTargetInfo,
    FailedExecuteExport,
    FailedExecuteRecv,
    FailedExecutePeriodicalRecv,
  };

  public enum NotificationID
  {
    /// <summary>
    /// SendNotifyCommand sends these as plain integers (Executed 0 through Exit 6), so reordering
    /// the members changes the values on the wire.
    /// </summary>
    Executed = 0,
    ExecuteFunction,
    UpdateAppContext,
    ActivateWindow,
    UpdateDeviceInfo,
    DoQuit,
    Exit
  };

  public enum V4Action
  {
    /// <summary>
    /// The numeric value travels as the Action argument, and the member name becomes part of mutex
    /// names, so renaming or reordering members changes both.
    /// </summary>
    LMUViewer = 0,
    LMURecv,
    LMUFileOpen,
    LMUExport,
    LMUSelectedRecv,
    LMUPeriodicalRecv,
    LMUOption
  };
  //--------------------------------------------------------------------
  public enum ActionState
  {
    /// <summary>
    /// Results of GetActionState: the mutex does not exist, it could be acquired, or it stayed held
    /// for 10 ms.
    /// </summary>
    NotExecuted = 0,
    Idle = 1,
    Busy
  };
  #endregion
}
