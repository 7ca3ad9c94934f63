/*
 * Declares the protocol's permissions as a Protocol Buffers enum; each member's integer is its
 * wire value, and OriginalName keeps its schema name for reflection and JSON.
 */
#pragma warning disable 1591, 0612, 3021
#region Designer generated code

using pb = global::Google.Protobuf;
using pbc = global::Google.Protobuf.Collections;
using pbr = global::Google.Protobuf.Reflection;
using scg = global::System.Collections.Generic;
namespace VALRAVIA.RIS.Protocol.v1 {

  #region Enums
  /// <summary>
  ///Permissions as an ENUM
  /// </summary>
  public enum Permissions {
    /// <summary>
    /// Zero is what an unset field of this enum type reads as, so a missing permission decodes as
    /// ManageUsers.
    /// </summary>
    [pbr::OriginalName("ManageUsers")] ManageUsers = 0,
    [pbr::OriginalName("ManageRoles")] ManageRoles = 1,
    [pbr::OriginalName("ManageDataSets")] ManageDataSets = 2,
    [pbr::OriginalName("ManageConfiguration")] ManageConfiguration = 3,
    [pbr::OriginalName("QueryPings")] QueryPings = 4,
    [pbr::OriginalName("QueryDataSets")] QueryDataSets = 5,
    [pbr::OriginalName("QueryRoles")] QueryRoles = 6,
    [pbr::OriginalName("QueryConnectedClients")] QueryConnectedClients = 7,
    [pbr::OriginalName("DownloadLogFiles")] DownloadLogFiles = 8,
    [pbr::OriginalName("Synchronization")] Synchronization = 9,
    /// <summary>
    /// Values run without gaps from 0 to 10.
    /// </summary>
    [pbr::OriginalName("QueryEventLogs")] QueryEventLogs = 10,
  }

  #endregion

}

#endregion Designer generated code
