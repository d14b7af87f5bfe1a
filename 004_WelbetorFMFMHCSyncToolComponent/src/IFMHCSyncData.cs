using System;
using System.Collections.Generic;

using Welbetor.FM.FMHCSyncToolLib;
using Welbetor.FM.FMHCSyncTool.Component.Comm;

namespace Welbetor.FM.FMHCSyncTool.Component
{
    /// <summary>
    /// FMHCSyncData interface
    /// </summary>
    public interface IFMHCSyncData
    {
        /// <summary>
        /// data id
        /// </summary>
        System.Guid DataId
        {
            get;
        }

        /// <summary>
        /// parent data id
        /// </summary>
        System.Guid ParentDataId
        {
            get;
        }

        /// <summary>
        /// file name
        /// </summary>
        string FileName
        {
            get;
        }

        /// <summary>
        /// data type
        /// </summary>
        int DataType
        {
            get;
        }

        /// <summary>
        /// file version
        /// </summary>
        int FileVersion
        {
            get;
        }

        /// <summary>
        /// file size
        /// </summary>
        long FileSize
        {
            get;
        }

        /// <summary>
        /// protocol type
        /// </summary>
        string ProtocolType
        {
            get;
        }

        /// <summary>
        /// manufacture id
        /// </summary>
        ushort ManufactureId
        {
            get;
        }

        /// <summary>
        /// device type
        /// </summary>
        ushort DeviceType
        {
            get;
        }

        /// <summary>
        /// device revision
        /// </summary>
        ushort DeviceRevision
        {
            get;
        }

        /// <summary>
        /// device id
        /// </summary>
        ulong DeviceID
        {
            get;
        }

        /// <summary>
        /// device tag
        /// </summary>
        string DeviceTag
        {
            get;
        }

        /// <summary>
        /// device long tag
        /// </summary>
        string DeviceLongTag
        {
            get;
        }

        /// <summary>
        /// address
        /// </summary>
        ushort Address
        {
            get;
        }

        /// <summary>
        /// file time
        /// </summary>
        long FileTime
        {
            get;
        }

        /// <summary>
        /// data attribute
        /// </summary>
        int DataAttribute
        {
            get;
        }

        /// <summary>
        /// reason
        /// </summary>
        string Reason
        {
            get;
            // Reason is settable so a caller can supply it before writing; the DTM item copies it
            // into the txt file.
            set;
        }

        /// <summary>
        /// dtm name
        /// </summary>
        string DTMName
        {
            get;
        }

        /// <summary>
        /// dtm vendor
        /// </summary>
        string DTMVendor
        {
            get;
        }

        /// <summary>
        /// dtm version
        /// </summary>
        string DTMVersion
        {
            get;
        }

        /// <summary>
        /// data base key
        /// </summary>
        string DBKey
        {
            get;
        }

        /// <summary>
        /// hart protocol revision
        /// </summary>
        ushort HARTProtocolRev
        {
            get;
        }

        /// <summary>
        /// hart descriptor
        /// </summary>
        string HARTDescriptor
        {
            get;
        }

        /// <summary>
        /// hart massage
        /// </summary>
        string HARTMessage
        {
            get;
        }

        /// <summary>
        /// dd file name
        /// </summary>
        string DDFileName
        {
            get;
        }

        /// <summary>
        /// can be translated
        /// </summary>
        bool CanTranslated
        {
            get;
        }

        /// <summary>
        /// has beeb translated
        /// </summary>
        bool HasBeenTranslated
        {
            get;
            // Settable so translation status can be marked by the caller after a conversion.
            set;
        }

        /// <summary>
        /// user check status
        /// </summary>
        bool UserCheckStatus
        {
            get;
            // Holds a user selection flag and is settable from outside.
            set;
        }

        /// <summary>
        /// item or not
        /// </summary>
        bool IsItem
        {
            get;
        }

        /// <summary>
        /// data parser of itself
        /// </summary>
        IManagedFMHCSyncDataParser MyParser
        {
            // May be null for items without a file parser; callers check before use, as the DTM
            // read from a source does.
            get;
        }

        /// <summary>
        /// comminicator proxy
        /// </summary>
        CommunicatorProxy ComProxy
        {
            // May be null; the DTM item always returns null here.
            get;
        }

        /// <summary>
        /// get count of data
        /// </summary>
        /// <returns>count of data</returns>
        int GetDataCount();

        /// <summary>
        /// get children of data
        /// </summary>
        /// <returns>children of data</returns>
        List<IFMHCSyncData> GetDataChildren();

        /// <summary>
        /// add item
        /// </summary>
        /// <param name="_data">data</param>
        /// <returns>true:succeeded to add item, false:faied to add item</returns>
        bool AddItem(IFMHCSyncData _data);

        /// <summary>
        /// remove all items
        /// </summary>
        /// <returns>true:succeeded to remove,false:failed to remove</returns>
        bool RemoveItems();

        /// <summary>
        /// read file
        /// </summary>
        /// <param name="_sourceFileName">source file name</param>
        /// <returns>error code</returns>
        int Read(string _sourceFileName);

        /// <summary>
        /// read file
        /// </summary>
        /// <param name="_sourceData">source data</param>
        /// <returns>error code</returns>
        int Read(IFMHCSyncData _sourceData);

        /// <summary>
        /// write file
        /// </summary>
        /// <param name="_fileName">file name</param>
        /// <param name="_fileType">file type</param>
        /// <returns>error code</returns>
        int Write(string _fileName, int _fileType);
    }
}
