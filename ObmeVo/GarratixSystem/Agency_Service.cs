/*
 * Declares serializable data classes for COM clients, and list classes for four of them. Each of
 * the nine item classes is a DataContract with an AutoDual class interface, so COM callers can
 * bind to its members early or late. Each list class derives from List<T>, gets no generated class
 * interface, and offers System.Collections.IList as its default COM interface.
 */
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Runtime.Serialization;

namespace ObmeVo.GarratixSystem
{
    /// <summary>
    /// Data objects that IAgency's operations return, with the COM exposure of the other data
    /// objects: AutoDual items, lists seen through IList.
    /// </summary>
    [DataContract]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class Entity
    {
    }

    /// <summary>
    /// ClassInterfaceType.None together with ComDefaultInterface means a COM caller works the list
    /// through IList members such as Count, Item and Add.
    /// </summary>
    [ComDefaultInterface(typeof(System.Collections.IList))]
    [ClassInterface(ClassInterfaceType.None)]
    public class EntityList : List<Entity>
    {
    }

    [DataContract]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class Employee
    {
    }

    [ComDefaultInterface(typeof(System.Collections.IList))]
    [ClassInterface(ClassInterfaceType.None)]
    public class EmployeeList : List<Employee>
    {
    }

    [DataContract]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ProfileStatus
    {
    }

    [ComDefaultInterface(typeof(System.Collections.IList))]
    [ClassInterface(ClassInterfaceType.None)]
    public class ProfileStatusList : List<ProfileStatus>
    {
    }

    [DataContract]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ProfileType
    {
    }

    [ComDefaultInterface(typeof(System.Collections.IList))]
    [ClassInterface(ClassInterfaceType.None)]
    public class ProfileTypeList : List<ProfileType>
    {
    }

    [DataContract]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class LECategory
    {
    }

    [DataContract]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class LEInputTag
    {
    }

    [DataContract]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class LEUniqueDataField
    {
    }

    [DataContract]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class LEFieldType
    {
    }

    [DataContract]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class LEFieldTag
    {
    }
}
