/*
 * Declares protocol-buffer message contracts for protobuf-net, so that chunk lists, chunk and file
 * errors, request completion records, and device and snapshot records can be read from and written
 * to the protobuf wire format. Each class only holds data. Scalar and byte-array fields have
 * getters and setters. Repeated fields are getter-only lists that start empty. Nesting is built by
 * one contract holding lists of another; for example, CHFileGroups holds
 * CHFileChecksumStorageHostChunkLists, which hold CHStorageHostChunkList and
 * CHFileChecksumChunkReferences, which in turn hold CHChunkReference. All encoding is done by the
 * protobuf-net serializer reading the attributes, and every class keeps an extension object so
 * fields with unknown tags are carried through a read-and-write round trip.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using ProtoBuf;
using ProtoBuf.Meta;

namespace chunkserver
{
/// <summary>
/// Pairs one file checksum with a list of chunk error entries. The ProtoContract and ProtoMember
/// Name values are schema names and never reach the wire, but the tag numbers do, so changing a tag
/// breaks reading existing data. System.Serializable only enables .NET runtime serialization and is
/// independent of protobuf-net.
/// </summary>
[ProtoContract ( Name = @"CHFileChunkError" )]
[System.Serializable]
public class CHFileChunkError : IExtensible
{
  private byte[] _file_checksum;
  /// <summary>
  /// IsRequired makes protobuf-net write this field even when it holds its default value. A byte
  /// array goes out as key byte 0x0A (field 1 shifted left three bits, OR wire type 2 for
  /// length-delimited), then the length as a varint, then the raw bytes.
  /// </summary>
  [ProtoMember(1, IsRequired = true, Name=@"file_checksum", DataFormat = DataFormat.Default)]
  public byte[] file_checksum
  {
    get { return _file_checksum; }
    set { _file_checksum = value; }
  }
  /// <summary>
  /// The list is created once and never replaced. On deserialization protobuf-net adds each decoded
  /// item through the getter, so a message with no field 2 leaves an empty list rather than null.
  /// </summary>
  private readonly List<CHChunkErrorIndex> _chunk_error = new List<CHChunkErrorIndex>();
  [ProtoMember(2, Name=@"chunk_error", DataFormat = DataFormat.Default)]
  public List<CHChunkErrorIndex> chunk_error
  {
    get { return _chunk_error; }
  }
  /// <summary>
  /// Backing store for fields whose tags this contract does not declare.
  /// Extensible.GetExtensionObject creates it lazily only when createIfMissing is true, so it stays
  /// null for messages without unknown fields.
  /// </summary>
  private IExtension extensionObject;
/// <summary>
/// Implemented explicitly so the hook is reachable only through the IExtensible interface, which
/// protobuf-net uses when reading and writing unknown fields.
/// </summary>
IExtension IExtensible.GetExtensionObject(bool createIfMissing)
  { return Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }
}

/// <summary>
/// Ties a storage container key to one nested error response; both fields are required, so both are
/// written on every serialization.
/// </summary>
[ProtoContract ( Name = @"CHStorageContainerError" )]
[System.Serializable]
public class CHStorageContainerError : IExtensible
{
  /// <summary>
  /// Kept as a string here and in CHStorageHostChunkList, while CHStorageContainerChunkList holds
  /// its key as a byte array. All three use the length-delimited wire type, but a string field must
  /// decode as valid UTF-8.
  /// </summary>
  private string _storage_container_key;
  [ProtoMember(1, IsRequired = true, Name=@"storage_container_key", DataFormat = DataFormat.Default)]
  public string storage_container_key
  {
    get { return _storage_container_key; }
    set { _storage_container_key = value; }
  }
  /// <summary>
  /// A nested message is written as a length-delimited sub-message under tag 2, so its whole
  /// encoding is prefixed by its byte length.
  /// </summary>
  private CHErrorResponse _error_response;
  [ProtoMember(2, IsRequired = true, Name=@"error_response", DataFormat = DataFormat.Default)]
  public CHErrorResponse error_response
  {
    get { return _error_response; }
    set { _error_response = value; }
  }
  private IExtension extensionObject;
IExtension IExtensible.GetExtensionObject(bool createIfMissing)
  { return Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }
}

/// <summary>
/// Groups a URL and a numeric status with optional status line, body, error and client checksum,
/// three name/value pair lists and a required token. Fields 1, 2 and 10 are required; fields 3, 5,
/// 6 and 7 are skipped on write while they equal their declared defaults.
/// </summary>
[ProtoContract ( Name = @"CHMethodCompletionInfo" )]
[System.Serializable]
public class CHMethodCompletionInfo : IExtensible
{
  private string _url;
  [ProtoMember(1, IsRequired = true, Name=@"url", DataFormat = DataFormat.Default)]
  public string url
  {
    get { return _url; }
    set { _url = value; }
  }
  private uint _response_status_code;
  /// <summary>
  /// TwosComplement means a plain varint with no ZigZag step. A value of 300 encodes as key 0x10
  /// (field 2, wire type 0) followed by 0xAC 0x02: the low seven bits 0101100 with the continuation
  /// bit set, then 300 shifted right by 7, which is 2.
  /// </summary>
  [ProtoMember(2, IsRequired = true, Name=@"response_status_code", DataFormat = DataFormat.TwosComplement)]
  public uint response_status_code
  {
    get { return _response_status_code; }
    set { _response_status_code = value; }
  }
  /// <summary>
  /// Starts as an empty string, and DefaultValue("") tells protobuf-net not to write the field
  /// while it still equals that value. A reader that finds no field 3 therefore keeps the
  /// initializer's empty string instead of null.
  /// </summary>
  private string _response_status_line = "";
  [DefaultValue("")]
  [ProtoMember(3, IsRequired = false, Name=@"response_status_line", DataFormat = DataFormat.Default)]
  public string response_status_line
  {
    get { return _response_status_line; }
    set { _response_status_line = value; }
  }
  private readonly List<CHNameValuePair> _vendor_response_headers = new List<CHNameValuePair>();
  [ProtoMember(4, Name=@"vendor_response_headers", DataFormat = DataFormat.Default)]
  public List<CHNameValuePair> vendor_response_headers
  {
    get { return _vendor_response_headers; }
  }
  private byte[] _response_body;
  /// <summary>
  /// Optional with a null default, so it is omitted on write while null, and a reader that finds no
  /// field 5 leaves it null.
  /// </summary>
  [DefaultValue(null)]
  [ProtoMember(5, IsRequired = false, Name=@"response_body", DataFormat = DataFormat.Default)]
  public byte[] response_body
  {
    get { return _response_body; }
    set { _response_body = value; }
  }
  private CHErrorResponse _error;
  /// <summary>
  /// Optional nested message; it stays null unless field 6 is present in the input.
  /// </summary>
  [DefaultValue(null)]
  [ProtoMember(6, IsRequired = false, Name=@"error", DataFormat = DataFormat.Default)]
  public CHErrorResponse error
  {
    get { return _error; }
    set { _error = value; }
  }
  private byte[] _client_computed_md5;
  /// <summary>
  /// Optional byte array under tag 7, omitted while null in the same way as response_body.
  /// </summary>
  [DefaultValue(null)]
  [ProtoMember(7, IsRequired = false, Name=@"client_computed_md5", DataFormat = DataFormat.Default)]
  public byte[] client_computed_md5
  {
    get { return _client_computed_md5; }
    set { _client_computed_md5 = value; }
  }
  /// <summary>
  /// This list and client_nv_pairs use the same element type but separate tags, 8 and 9, so entries
  /// from the two lists never mix on the wire. Each element is written as its own field occurrence,
  /// in list order.
  /// </summary>
  private readonly List<CHNameValuePair> _vendor_nv_pairs = new List<CHNameValuePair>();
  [ProtoMember(8, Name=@"vendor_nv_pairs", DataFormat = DataFormat.Default)]
  public List<CHNameValuePair> vendor_nv_pairs
  {
    get { return _vendor_nv_pairs; }
  }
  private readonly List<CHNameValuePair> _client_nv_pairs = new List<CHNameValuePair>();
  [ProtoMember(9, Name=@"client_nv_pairs", DataFormat = DataFormat.Default)]
  public List<CHNameValuePair> client_nv_pairs
  {
    get { return _client_nv_pairs; }
  }
  private string _storage_container_authorization_token;
  /// <summary>
  /// Tag 10 still fits a one-byte key, because tags 1 through 15 do: (10 &lt;&lt; 3) | 2 = 82, or
  /// 0x52. Tags from 16 upward need two key bytes.
  /// </summary>
  [ProtoMember(10, IsRequired = true, Name=@"storage_container_authorization_token", DataFormat = DataFormat.Default)]
  public string storage_container_authorization_token
  {
    get { return _storage_container_authorization_token; }
    set { _storage_container_authorization_token = value; }
  }
  private IExtension extensionObject;
IExtension IExtensible.GetExtensionObject(bool createIfMissing)
  { return Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }
}

/// <summary>
/// Wraps a repeated field 1 of CHMethodCompletionInfo so that many completion records can travel as
/// one message. Decoding appends them in wire order.
/// </summary>
[ProtoContract ( Name = @"CHMethodCompletionInfoList" )]
[System.Serializable]
public class CHMethodCompletionInfoList : IExtensible
{
  private readonly List<CHMethodCompletionInfo> _method_completion_info = new List<CHMethodCompletionInfo>();
  [ProtoMember(1, Name=@"method_completion_info", DataFormat = DataFormat.Default)]
  public List<CHMethodCompletionInfo> method_completion_info
  {
    get { return _method_completion_info; }
  }
  private IExtension extensionObject;
IExtension IExtensible.GetExtensionObject(bool createIfMissing)
  { return Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }
}

/// <summary>
/// Pairs a required file checksum and authorization string with the CHChunkInfo entries for that
/// file. Both required fields are written even when they hold defaults.
/// </summary>
[ProtoContract ( Name = @"CHFileChunkList" )]
[System.Serializable]
public class CHFileChunkList : IExtensible
{
  private byte[] _file_checksum;
  [ProtoMember(1, IsRequired = true, Name=@"file_checksum", DataFormat = DataFormat.Default)]
  public byte[] file_checksum
  {
    get { return _file_checksum; }
    set { _file_checksum = value; }
  }
  private string _authorization;
  [ProtoMember(2, IsRequired = true, Name=@"authorization", DataFormat = DataFormat.Default)]
  public string authorization
  {
    get { return _authorization; }
    set { _authorization = value; }
  }
  /// <summary>
  /// Filled in wire order during deserialization. It is empty, never null, when the message carries
  /// no field 3.
  /// </summary>
  private readonly List<CHChunkInfo> _chunk_info = new List<CHChunkInfo>();
  [ProtoMember(3, Name=@"chunk_info", DataFormat = DataFormat.Default)]
  public List<CHChunkInfo> chunk_info
  {
    get { return _chunk_info; }
  }
  private IExtension extensionObject;
IExtension IExtensible.GetExtensionObject(bool createIfMissing)
  { return Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }
}

/// <summary>
/// Outer wrapper holding any number of CHFileChunkList messages as repeated field 1.
/// </summary>
[ProtoContract ( Name = @"CHFileChunkLists" )]
[System.Serializable]
public class CHFileChunkLists : IExtensible
{
  private readonly List<CHFileChunkList> _file_chunk_list = new List<CHFileChunkList>();
  [ProtoMember(1, Name=@"file_chunk_list", DataFormat = DataFormat.Default)]
  public List<CHFileChunkList> file_chunk_list
  {
    get { return _file_chunk_list; }
  }
  private IExtension extensionObject;
IExtension IExtensible.GetExtensionObject(bool createIfMissing)
  { return Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }
}

/// <summary>
/// Describes one storage container: its key, host info, the checksums of its chunks and an
/// authorization token. Three of its four fields are required.
/// </summary>
[ProtoContract ( Name = @"CHStorageContainerChunkList" )]
[System.Serializable]
public class CHStorageContainerChunkList : IExtensible
{
  private byte[] _storage_container_key;
  [ProtoMember(1, IsRequired = true, Name=@"storage_container_key", DataFormat = DataFormat.Default)]
  public byte[] storage_container_key
  {
    get { return _storage_container_key; }
    set { _storage_container_key = value; }
  }
  private CHHostInfo _host_info;
  [ProtoMember(2, IsRequired = true, Name=@"host_info", DataFormat = DataFormat.Default)]
  public CHHostInfo host_info
  {
    get { return _host_info; }
    set { _host_info = value; }
  }
  /// <summary>
  /// Repeated bytes cannot be packed, so each checksum is written as a separate field-3 entry with
  /// its own key and length prefix. The list keeps the order in which the entries arrive.
  /// </summary>
  private readonly List<byte[]> _chunk_checksum = new List<byte[]>();
  [ProtoMember(3, Name=@"chunk_checksum", DataFormat = DataFormat.Default)]
  public List<byte[]> chunk_checksum
  {
    get { return _chunk_checksum; }
  }
  private string _storage_container_authorization_token;
  [ProtoMember(4, IsRequired = true, Name=@"storage_container_authorization_token", DataFormat = DataFormat.Default)]
  public string storage_container_authorization_token
  {
    get { return _storage_container_authorization_token; }
    set { _storage_container_authorization_token = value; }
  }
  private IExtension extensionObject;
IExtension IExtensible.GetExtensionObject(bool createIfMissing)
  { return Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }
}

/// <summary>
/// Top-level message pairing container chunk lists with file errors, plus an optional verbosity
/// level.
/// </summary>
[ProtoContract ( Name = @"CHStorageContainerChunkLists" )]
[System.Serializable]
public class CHStorageContainerChunkLists : IExtensible
{
  private readonly List<CHStorageContainerChunkList> _storage_container_chunk_list = new List<CHStorageContainerChunkList>();
  [ProtoMember(1, Name=@"storage_container_chunk_list", DataFormat = DataFormat.Default)]
  public List<CHStorageContainerChunkList> storage_container_chunk_list
  {
    get { return _storage_container_chunk_list; }
  }
  private readonly List<CHFileError> _file_error = new List<CHFileError>();
  [ProtoMember(2, Name=@"file_error", DataFormat = DataFormat.Default)]
  public List<CHFileError> file_error
  {
    get { return _file_error; }
  }
  private uint _verbosity_level = default(uint);
  /// <summary>
  /// The default is 0 and DefaultValue(0) suppresses writing it, so only nonzero levels appear on
  /// the wire. A level of 1 encodes as 0x18 0x01, where 0x18 is field 3 with wire type 0.
  /// </summary>
  [ProtoMember(3, IsRequired = false, Name=@"verbosity_level", DataFormat = DataFormat.TwosComplement)]
  [global::System.ComponentModel.DefaultValue(default(uint))]
  public uint verbosity_level
  {
    get { return _verbosity_level; }
    set { _verbosity_level = value; }
  }
  private IExtension extensionObject;
IExtension IExtensible.GetExtensionObject(bool createIfMissing)
  { return Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }
}

/// <summary>
/// Wraps a repeated field 1 of CHStorageContainerError entries.
/// </summary>
[ProtoContract ( Name = @"CHStorageContainerErrorList" )]
[System.Serializable]
public class CHStorageContainerErrorList : IExtensible
{
  private readonly List<CHStorageContainerError> _storage_container_error = new List<CHStorageContainerError>();
  [ProtoMember(1, Name=@"storage_container_error", DataFormat = DataFormat.Default)]
  public List<CHStorageContainerError> storage_container_error
  {
    get { return _storage_container_error; }
  }
  private IExtension extensionObject;
IExtension IExtensible.GetExtensionObject(bool createIfMissing)
  { return Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }
}

/// <summary>
/// Uses the same tags 1 and 2 with the same types as CHFileChunkList (file_checksum,
/// authorization). Field 3, however, holds raw checksum bytes, not CHChunkInfo messages, so the two
/// are not interchangeable beyond those first two fields.
/// </summary>
[ProtoContract( Name = @"CHFileChecksumAuthorization" )]
[System.Serializable]
public class CHFileChecksumAuthorization : IExtensible
{
  private byte[] _file_checksum;
  [ProtoMember(1, IsRequired = true, Name=@"file_checksum", DataFormat = DataFormat.Default)]
  public byte[] file_checksum
  {
    get { return _file_checksum; }
    set { _file_checksum = value; }
  }
  private string _authorization;
  [ProtoMember(2, IsRequired = true, Name=@"authorization", DataFormat = DataFormat.Default)]
  public string authorization
  {
    get { return _authorization; }
    set { _authorization = value; }
  }
  private readonly List<byte[]> _chunk_checksums = new List<byte[]>();
  [ProtoMember(3, Name=@"chunk_checksums", DataFormat = DataFormat.Default)]
  public List<byte[]> chunk_checksums
  {
    get { return _chunk_checksums; }
  }
  private IExtension extensionObject;
IExtension IExtensible.GetExtensionObject(bool createIfMissing)
  { return Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }
}

/// <summary>
/// Wraps a repeated field 1 of CHFileChecksumAuthorization entries.
/// </summary>
[ProtoContract ( Name = @"CHFileChecksumAuthorizationList" )]
[System.Serializable]
public class CHFileChecksumAuthorizationList : IExtensible
{
  private readonly List<CHFileChecksumAuthorization> _file_checksum_authorization = new List<CHFileChecksumAuthorization>();
  [ProtoMember(1, Name=@"file_checksum_authorization", DataFormat = DataFormat.Default)]
  public List<CHFileChecksumAuthorization> file_checksum_authorization
  {
    get { return _file_checksum_authorization; }
  }
  private IExtension extensionObject;
IExtension IExtensible.GetExtensionObject(bool createIfMissing)
  { return Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }
}

/// <summary>
/// Holds two required unsigned 64-bit values written as plain varints. A container_index of 300
/// encodes as 0x08 0xAC 0x02, and a value of 0 is still written as 0x08 0x00 because IsRequired
/// forces output.
/// </summary>
[ProtoContract ( Name = @"CHChunkReference" )]
[System.Serializable]
public class CHChunkReference : IExtensible
{
  private ulong _container_index;
  [ProtoMember(1, IsRequired = true, Name=@"container_index", DataFormat = DataFormat.TwosComplement)]
  public ulong container_index
  {
    get { return _container_index; }
    set { _container_index = value; }
  }
  private ulong _chunk_index;
  [ProtoMember(2, IsRequired = true, Name=@"chunk_index", DataFormat = DataFormat.TwosComplement)]
  public ulong chunk_index
  {
    get { return _chunk_index; }
    set { _chunk_index = value; }
  }
  private IExtension extensionObject;
IExtension IExtensible.GetExtensionObject(bool createIfMissing)
  { return Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }
}

[ProtoContract ( Name = @"CHFileChecksumChunkReferences" )]
[System.Serializable]
public class CHFileChecksumChunkReferences : IExtensible
{
  /// <summary>
  /// Required, so a reference list is always tied to a written file checksum.
  /// </summary>
  private byte[] _file_checksum;
  [ProtoMember(1, IsRequired = true, Name=@"file_checksum", DataFormat = DataFormat.Default)]
  public byte[] file_checksum
  {
    get { return _file_checksum; }
    set { _file_checksum = value; }
  }
  /// <summary>
  /// Decoded entries are appended in wire order, so the list preserves the order in which the
  /// references were sent.
  /// </summary>
  private readonly List<CHChunkReference> _chunk_references = new List<CHChunkReference>();
  [ProtoMember(2, Name=@"chunk_references", DataFormat = DataFormat.Default)]
  public List<CHChunkReference> chunk_references
  {
    get { return _chunk_references; }
  }
  private IExtension extensionObject;
IExtension IExtensible.GetExtensionObject(bool createIfMissing)
  { return Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }
}

/// <summary>
/// Combines storage host chunk lists with per-file chunk reference lists under tags 1 and 2. It
/// declares no fields of its own besides these two repeated lists.
/// </summary>
[ProtoContract ( Name = @"CHFileChecksumStorageHostChunkLists" )]
[System.Serializable]
public class CHFileChecksumStorageHostChunkLists : IExtensible
{
  private readonly List<CHStorageHostChunkList> _storage_host_chunk_list = new List<CHStorageHostChunkList>();
  [ProtoMember(1, Name=@"storage_host_chunk_list", DataFormat = DataFormat.Default)]
  public List<CHStorageHostChunkList> storage_host_chunk_list
  {
    get { return _storage_host_chunk_list; }
  }
  private readonly List<CHFileChecksumChunkReferences> _file_checksum_chunk_references = new List<CHFileChecksumChunkReferences>();
  [ProtoMember(2, Name=@"file_checksum_chunk_references", DataFormat = DataFormat.Default)]
  public List<CHFileChecksumChunkReferences> file_checksum_chunk_references
  {
    get { return _file_checksum_chunk_references; }
  }
  private IExtension extensionObject;
IExtension IExtensible.GetExtensionObject(bool createIfMissing)
  { return Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }
}

/// <summary>
/// Outermost grouping message holding file groups, file errors and file chunk errors under tags 1
/// to 3, plus an optional verbosity level.
/// </summary>
[ProtoContract ( Name = @"CHFileGroups" )]
[System.Serializable]
public class CHFileGroups : IExtensible
{
  private readonly List<CHFileChecksumStorageHostChunkLists> _file_groups = new List<CHFileChecksumStorageHostChunkLists>();
  [ProtoMember(1, Name=@"file_groups", DataFormat = DataFormat.Default)]
  public List<CHFileChecksumStorageHostChunkLists> file_groups
  {
    get { return _file_groups; }
  }
  private readonly List<CHFileError> _file_error = new List<CHFileError>();
  [ProtoMember(2, Name=@"file_error", DataFormat = DataFormat.Default)]
  public List<CHFileError> file_error
  {
    get { return _file_error; }
  }
  private readonly List<CHFileChunkError> _file_chunk_error = new List<CHFileChunkError>();
  [ProtoMember(3, Name=@"file_chunk_error", DataFormat = DataFormat.Default)]
  public List<CHFileChunkError> file_chunk_error
  {
    get { return _file_chunk_error; }
  }
  private uint _verbosity_level = default(uint);
  /// <summary>
  /// Same rule as the verbosity level in CHStorageContainerChunkLists, but under tag 4: a 0 is not
  /// written, and a 1 encodes as 0x20 0x01.
  /// </summary>
  [ProtoMember(4, IsRequired = false, Name=@"verbosity_level", DataFormat = DataFormat.TwosComplement)]
  [global::System.ComponentModel.DefaultValue(default(uint))]
  public uint verbosity_level
  {
    get { return _verbosity_level; }
    set { _verbosity_level = value; }
  }
  private IExtension extensionObject;
IExtension IExtensible.GetExtensionObject(bool createIfMissing)
  { return Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }
}

/// <summary>
/// Carries only a repeated bytes field 1, each checksum written as a separate length-prefixed
/// entry.
/// </summary>
[ProtoContract ( Name = @"CHChunkChecksumList" )]
[System.Serializable]
public class CHChunkChecksumList : IExtensible
{
  private readonly List<byte[]> _chunk_checksum = new List<byte[]>();
  [ProtoMember(1, Name=@"chunk_checksum", DataFormat = DataFormat.Default)]
  public List<byte[]> chunk_checksum
  {
    get { return _chunk_checksum; }
  }
  private IExtension extensionObject;
IExtension IExtensible.GetExtensionObject(bool createIfMissing)
  { return Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }
}

/// <summary>
/// Host info and the container key are required, and the chunk list between them is repeated. Tag
/// order on the wire follows the tag numbers, not the order of declaration.
/// </summary>
[ProtoContract ( Name = @"CHStorageHostChunkList" )]
[System.Serializable]
public class CHStorageHostChunkList : IExtensible
{
  private CHHostInfo _host_info;
  [ProtoMember(1, IsRequired = true, Name=@"host_info", DataFormat = DataFormat.Default)]
  public CHHostInfo host_info
  {
    get { return _host_info; }
    set { _host_info = value; }
  }
  private readonly List<CHChunkInfo> _chunk_info = new List<CHChunkInfo>();
  [ProtoMember(2, Name=@"chunk_info", DataFormat = DataFormat.Default)]
  public List<CHChunkInfo> chunk_info
  {
    get { return _chunk_info; }
  }
  private string _storage_container_key;
  [ProtoMember(3, IsRequired = true, Name=@"storage_container_key", DataFormat = DataFormat.Default)]
  public string storage_container_key
  {
    get { return _storage_container_key; }
    set { _storage_container_key = value; }
  }
  private string _storage_container_authorization_token;
  [ProtoMember(4, IsRequired = true, Name=@"storage_container_authorization_token", DataFormat = DataFormat.Default)]
  public string storage_container_authorization_token
  {
    get { return _storage_container_authorization_token; }
    set { _storage_container_authorization_token = value; }
  }
  private IExtension extensionObject;
IExtension IExtensible.GetExtensionObject(bool createIfMissing)
  { return Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }
}

/// <summary>
/// Shares tag 1 and its element type with CHFileChecksumStorageHostChunkLists, so field 1 in either
/// message decodes into CHStorageHostChunkList entries the same way. Field 2, however, holds
/// CHChunkError entries here.
/// </summary>
[ProtoContract( Name = @"vStorageHostChunkLists" )]
[System.Serializable]
public class vStorageHostChunkLists : IExtensible
{
  private readonly List<CHStorageHostChunkList> _storage_host_chunk_list = new List<CHStorageHostChunkList>();
  [ProtoMember(1, Name=@"storage_host_chunk_list", DataFormat = DataFormat.Default)]
  public List<CHStorageHostChunkList> storage_host_chunk_list
  {
    get { return _storage_host_chunk_list; }
  }
  private readonly List<CHChunkError> _chunk_error = new List<CHChunkError>();
  [ProtoMember(2, Name=@"chunk_error", DataFormat = DataFormat.Default)]
  public List<CHChunkError> chunk_error
  {
    get { return _chunk_error; }
  }
  private IExtension extensionObject;
IExtension IExtensible.GetExtensionObject(bool createIfMissing)
  { return Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }
}
}
namespace ICloudBackup
{
/// <summary>
/// Pairs a required account identifier string with a repeated bytes field of device identifiers.
/// Each identifier is written as its own field-2 entry.
/// </summary>
[ProtoContract ( Name = @"MBSBackupDevices" )]
[System.Serializable]
public class MBSBackupDevices : IExtensible
{
  private string _accountID;
  [ProtoMember(1, IsRequired = true, Name=@"accountID", DataFormat = DataFormat.Default)]
  public string accountID
  {
    get { return _accountID; }
    set { _accountID = value; }
  }
  private readonly List<byte[]> _backupUDIDs = new List<byte[]>();
  [ProtoMember(2, Name=@"backupUDIDs", DataFormat = DataFormat.Default)]
  public List<byte[]> backupUDIDs
  {
    get { return _backupUDIDs; }
  }
  private IExtension extensionObject;
IExtension IExtensible.GetExtensionObject(bool createIfMissing)
  { return Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }
}

/// <summary>
/// Every one of its seven fields is required, so all are written on every serialization, including
/// integers that are 0.
/// </summary>
[ProtoContract ( Name = @"MBSSnapshotAttributes" )]
[System.Serializable]
public class MBSSnapshotAttributes : IExtensible
{
  private string _deviceName;
  [ProtoMember(1, IsRequired = true, Name=@"deviceName", DataFormat = DataFormat.Default)]
  public string deviceName
  {
    get { return _deviceName; }
    set { _deviceName = value; }
  }
  private string _productVersion;
  [ProtoMember(2, IsRequired = true, Name=@"productVersion", DataFormat = DataFormat.Default)]
  public string productVersion
  {
    get { return _productVersion; }
    set { _productVersion = value; }
  }
  private string _buildVersion;
  [ProtoMember(3, IsRequired = true, Name=@"buildVersion", DataFormat = DataFormat.Default)]
  public string buildVersion
  {
    get { return _buildVersion; }
    set { _buildVersion = value; }
  }
  private int _keybagID;
  /// <summary>
  /// A plain varint with no ZigZag step, so negative values always take ten bytes, while small
  /// non-negative ones take one. For example, 1 encodes as 0x20 0x01, but -1 needs ten value bytes.
  /// </summary>
  [ProtoMember(4, IsRequired = true, Name=@"keybagID", DataFormat = DataFormat.TwosComplement)]
  public int keybagID
  {
    get { return _keybagID; }
    set { _keybagID = value; }
  }
  private byte[] _keybagUUID;
  /// <summary>
  /// Required byte array under tag 5, written length-prefixed.
  /// </summary>
  [ProtoMember(5, IsRequired = true, Name=@"keybagUUID", DataFormat = DataFormat.Default)]
  public byte[] keybagUUID
  {
    get { return _keybagUUID; }
    set { _keybagUUID = value; }
  }
  private int _backupReason;
  /// <summary>
  /// Encoded the same way as keybagID. This type gives no meaning to the values of this field or of
  /// backupType.
  /// </summary>
  [ProtoMember(6, IsRequired = true, Name=@"backupReason", DataFormat = DataFormat.TwosComplement)]
  public int backupReason
  {
    get { return _backupReason; }
    set { _backupReason = value; }
  }
  private int _backupType;
  [ProtoMember(7, IsRequired = true, Name=@"backupType", DataFormat = DataFormat.TwosComplement)]
  public int backupType
  {
    get { return _backupType; }
    set { _backupType = value; }
  }
  private IExtension extensionObject;
IExtension IExtensible.GetExtensionObject(bool createIfMissing)
  { return Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }
}
}
