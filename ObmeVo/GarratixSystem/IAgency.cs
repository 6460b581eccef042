/*
 * Declares a WCF service contract in which every operation is dispatched on its Action string and
 * also declares GarratixServiceFault as a typed fault, sent under one shared fault action.
 * Operations take entity, employee and user-name values and return single values, typed lists or
 * nothing. The interface itself holds no state and sets no order of calls, so any such rules
 * belong to the class that implements it. The fixed Guid gives the interface a stable COM
 * identity.
 */
using System;
using System.ServiceModel;
using System.Runtime.InteropServices;

using System.Collections.Generic;

namespace ObmeVo.GarratixSystem
{
    /// <summary>
    /// The contract namespace becomes the XML namespace of every message, so changing it breaks
    /// clients built against the current one.
    /// </summary>
    [ServiceContract ( Namespace = "http://services.example" )]
    [GuidAttribute ( "4FE6C6D5-52DE-4876-B29E-0FF3DFD3E6ED" )]
    public interface IAgency
    {
        /// <summary>
        /// Incoming messages are matched to operations by this Action value, so renaming the method
        /// alone is harmless, but editing the Action string stops existing clients from reaching
        /// it.
        /// </summary>
        [OperationContract ( Action = "Agency.GetUserCurrentEntity" ), FaultContract ( typeof ( GarratixServiceFault ), Action = "http://services.example/fault" )]
        Entity GetUserCurrentEntity ( String sUserName );

        [OperationContract ( Action = "Agency.SetUserCurrentEntity" ), FaultContract ( typeof ( GarratixServiceFault ), Action = "http://services.example/fault" )]
        void SetUserCurrentEntity ( String sUserName, Int32 iEntityID );

        [OperationContract ( Action = "Agency.GetEntities" ), FaultContract ( typeof ( GarratixServiceFault ), Action = "http://services.example/fault" )]
        EntityList GetEntities ();

        [OperationContract ( Action = "Agency.GetEmployees" ), FaultContract ( typeof ( GarratixServiceFault ), Action = "http://services.example/fault" )]
        EmployeeList GetEmployees ();

        [OperationContract ( Action = "Agency.GetEmployeeID" ), FaultContract ( typeof ( GarratixServiceFault ), Action = "http://services.example/fault" )]
        Int32 GetEmployeeID ( String sUserName );

        [OperationContract ( Action = "Agency.GetProfileStatusList" ), FaultContract ( typeof ( GarratixServiceFault ), Action = "http://services.example/fault" )]
        ProfileStatusList GetProfileStatusList ();
        
        [OperationContract ( Action = "Agency.GetProfileTypeList" ), FaultContract ( typeof ( GarratixServiceFault ), Action = "http://services.example/fault" )]
        ProfileTypeList GetProfileTypeList ();

        [OperationContract ( Action = "Agency.GetLETemplateCategories" ), FaultContract ( typeof ( GarratixServiceFault ), Action = "http://services.example/fault" )]
        List<LECategory> GetLETemplateCategories();

        [OperationContract ( Action = "Agency.GetLEInputFieldTags" ), FaultContract ( typeof ( GarratixServiceFault ), Action = "http://services.example/fault" )]
        List<LEInputTag> GetLEInputFieldTags ( Int32 entityID, Boolean showAll);

        [OperationContract ( Action = "Agency.GetLEUniqueDataFields" ), FaultContract ( typeof ( GarratixServiceFault ), Action = "http://services.example/fault" )]
        List<LEUniqueDataField> GetLEUniqueDataFields ( Int32 entityID );

        [OperationContract ( Action = "Agency.GetLEFieldType" ), FaultContract ( typeof ( GarratixServiceFault ), Action = "http://services.example/fault" )]
        List<LEFieldType> GetLEFieldType ( String TemplateType);

        [OperationContract ( Action = "Agency.GetLEFieldTags" ), FaultContract ( typeof ( GarratixServiceFault ), Action = "http://services.example/fault" )]
        List<LEFieldTag> GetLEFieldTags ( String TemplateType, String CategoryType);

        [OperationContract ( Action = "Agency.InsertInputFieldTag" ), FaultContract ( typeof ( GarratixServiceFault ), Action = "http://services.example/fault" )]
        void InsertInputFieldTag ( Int32 entityID,String fieldTag );

        [OperationContract ( Action = "Agency.GetTemplate" ), FaultContract ( typeof ( GarratixServiceFault ), Action = "http://services.example/fault" )]
        Int32[] GetTemplate ( Int32 entityID, String file );

        /// <summary>
        /// Parameter names become element names in the request message, so renaming any of these
        /// eight parameters changes the wire format.
        /// </summary>
        [OperationContract ( Action = "Agency.ModifyTemplate" ), FaultContract ( typeof ( GarratixServiceFault ), Action = "http://services.example/fault" )]
        void ModifyTemplate ( Int32 entityID, Int32 EmployeeID, Int32 categoryID, String file, Int32 docID, String userName, String tempath, String fileExtension );

        /// <summary>
        /// Here entityID is a long, unlike the Int32 entity IDs in the other operations, so a value
        /// above Int32.MaxValue is accepted at this boundary.
        /// </summary>
        [OperationContract ( Action = "Agency.UploadTemplate" ), FaultContract ( typeof ( GarratixServiceFault ), Action = "http://services.example/fault" )]
        void UploadTemplate (long entityID, string filespec, int sequence, byte[] data);

        [OperationContract ( Action = "Agency.CheckLEPermissions" ), FaultContract ( typeof ( GarratixServiceFault ), Action = "http://services.example/fault" )]
        Boolean CheckLEPermissions ( Int32 uploadType, Int32 entityID, Int32 EmployeeID, String userName );

        [OperationContract ( Action = "Agency.UpdateDocPrintDate" ), FaultContract ( typeof ( GarratixServiceFault ), Action = "http://services.example/fault" )]
        void UpdateDocPrintDate ( Int32 docID, DateTime dt );
    }
}
