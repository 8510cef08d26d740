/*
 * Plain data holders for parameter definitions: a header with its list of field descriptors, a
 * record of settings for extra numeric and date fields, and a translation entry. None of these
 * classes has logic beyond default values, except the shallow copy in cls_ParamTranslation.Clone.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Holds one property per setting for the numeric fields NumField6 to NumField10 and the date
    /// fields DateField1 and DateField2. Every number defaults to 0 and every name to an empty
    /// string, so a new instance has every extra field at 0.
    /// </summary>
    public class cls_ParamDescExtra
    {
        public long ID { get; set; }                 
        public long ParamDescID { get; set; }      

        /// <summary>
        /// Each numeric field has the same seven settings: the base value, _Mandatory, _Position,
        /// _ShowInList, Ref, RefParamID and RefNonPar, plus a _Name below. Only the RefParamID
        /// values are long; the rest are int.
        /// </summary>
        public int NumField6 { get; set; } = 0;    
        public int NumField7 { get; set; } = 0;    
        public int NumField8 { get; set; } = 0;    
        public int NumField9 { get; set; } = 0;    
        public int NumField10 { get; set; } = 0;   
        public int NumField6_Mandatory { get; set; } = 0;   
        public int NumField7_Mandatory { get; set; } = 0;   
        public int NumField8_Mandatory { get; set; } = 0;   
        public int NumField9_Mandatory { get; set; } = 0;   
        public int NumField10_Mandatory { get; set; } = 0;  
        public int NumField6_Position { get; set; } = 0;   
        public int NumField7_Position { get; set; } = 0;   
        public int NumField8_Position { get; set; } = 0;   
        public int NumField9_Position { get; set; } = 0;   
        public int NumField10_Position { get; set; } = 0;  
        public int NumField6_ShowInList { get; set; } = 0;  
        public int NumField7_ShowInList { get; set; } = 0;  
        public int NumField8_ShowInList { get; set; } = 0;  
        public int NumField9_ShowInList { get; set; } = 0;  
        public int NumField10_ShowInList { get; set; } = 0; 
        public int NumField6Ref { get; set; } = 0;        
        public int NumField7Ref { get; set; } = 0;         
        public int NumField8Ref { get; set; } = 0;         
        public int NumField9Ref { get; set; } = 0;         
        public int NumField10Ref { get; set; } = 0;        
        public long NumField6RefParamID { get; set; } = 0;  
        public long NumField7RefParamID { get; set; } = 0;  
        public long NumField8RefParamID { get; set; } = 0;  
        public long NumField9RefParamID { get; set; } = 0;  
        public long NumField10RefParamID { get; set; } = 0; 
        public int NumField6RefNonPar { get; set; } = 0;    
        public int NumField7RefNonPar { get; set; } = 0;    
        public int NumField8RefNonPar { get; set; } = 0;    
        public int NumField9RefNonPar { get; set; } = 0;    
        public int NumField10RefNonPar { get; set; } = 0;   

        /// <summary>
        /// The two date fields follow the same pattern with just four settings (base value,
        /// _Mandatory, _Position, _ShowInList) and no reference settings.
        /// </summary>
        public int DateField1 { get; set; } = 0;            
        public int DateField2 { get; set; } = 0;            
        public int DateField1_Mandatory { get; set; } = 0;  
        public int DateField2_Mandatory { get; set; } = 0;  
        public int DateField1_Position { get; set; } = 0;    
        public int DateField2_Position { get; set; } = 0;    
        public int DateField1_ShowInList { get; set; } = 0;  
        public int DateField2_ShowInList { get; set; } = 0;  

        public string NumField6_Name { get; set; } = "";         
        public string NumField7_Name { get; set; } = "";         
        public string NumField8_Name { get; set; } = "";         
        public string NumField9_Name { get; set; } = "";         
        public string NumField10_Name { get; set; } = "";        
        public string DateField1_Name { get; set; } = "";        
        public string DateField2_Name { get; set; } = "";        
    }
    /// <summary>
    /// Describes one field of a parameter definition; cls_ParamDescHeader keeps these in its Fields
    /// list. Column defaults to 1, while the other numbers default to 0.
    /// </summary>
    public class cls_ParamDescField
    {
        public long ID = 0;                 
        public long ParamDescHeaderID = 0;  
        public FieldType FieldType;         
        public int FieldCounter = 0;        
        /// <summary>
        /// Every YesNoType flag in this class starts at the enum member with value 0.
        /// </summary>
        public YesNoType Mandatory = 0;       

        public int Position = 0;              

        public int Width = 0;               

        public int Height = 0;              
        public YesNoType ShowInList = 0;        
        public YesNoType ReferenceFlag = 0;     
        /// <summary>
        /// Both ids default to 0.
        /// </summary>
        public long RefParamID = 0;          
        public long RefNonParamID = 0;       
        public YesNoType UniqueFlag = 0;        
        public YesNoType UserMaintainableFlag = 0; 
                                                   
        public string Name = "";            
        public string Comments = "";        
        public string DateFormat = "";      
        public string _FieldTypeCode = "";  
        public string _RefParamName = "";   
        public string _RefNonParamCode = "";  
        public string _RefNonParamMenuName = ""; 
        public int Column = 1; 
    }
    /// <summary>
    /// ID starts at -1 rather than 0, and Editable and Active start as Yes, so a new header differs
    /// from an all-default one.
    /// </summary>
    public class cls_ParamDescHeader
    {
        public long ID = -1;                
        public string ParamName = "";       
        public string Description = "";     
        public YesNoType Editable = YesNoType.Yes; 
        /// <summary>
        /// _OrigGroupID and _OrigParamName sit beside GroupID and ParamName, but nothing in this
        /// class copies values between them.
        /// </summary>
        public long _OrigGroupID;
        public long GroupID = 0;            
        public YesNoType Active = YesNoType.Yes;   
        public string OrderBy = "";         
        public string Notes = "";           
        public DateTime EnteredDate;     
        public long EnteredByID = 0;        
        public DateTime LastUpdated;        
        public long LastUpdatedByID = 0;    
        /// <summary>
        /// Starts as an empty list, so fields can be added to a new header without a null check.
        /// </summary>
        public List<cls_ParamDescField> Fields = new List<cls_ParamDescField>(); 
        public string      _OrigParamName = "";           
        public YesNoType   PartlyEditableFlag;            
    }
    /// <summary>
    /// Clone uses MemberwiseClone. Every field is a long or a string, and strings are immutable, so
    /// changing the copy never affects the original.
    /// </summary>
    public class cls_ParamTranslation : ICloneable
    {
        public long ID;
        public object Clone()
        {
            return MemberwiseClone();
        }
        public string Param = ""; 
        public string Code = "";		
        public string Description = "";
    }
}
