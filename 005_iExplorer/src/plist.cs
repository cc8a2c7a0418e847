using System;
using System.Xml.Serialization;

[System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1")]
[System.SerializableAttribute()]
[System.Diagnostics.DebuggerStepThroughAttribute()]
[System.ComponentModel.DesignerCategoryAttribute("code")]
[System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true)]
[System.Xml.Serialization.XmlRootAttribute(Namespace="", IsNullable=false)]
public partial class plist {

    private object itemField;

    private ItemChoiceType1 itemElementNameField;

    private string versionField;

    public plist() {
        this.versionField = "1.0";
    }

    [System.Xml.Serialization.XmlElementAttribute("date", typeof(string))]
    [System.Xml.Serialization.XmlElementAttribute("true", typeof(string))]
    [System.Xml.Serialization.XmlElementAttribute("array", typeof(array))]
    [System.Xml.Serialization.XmlElementAttribute("data", typeof(string))]
    [System.Xml.Serialization.XmlElementAttribute("dict", typeof(dict))]
    [System.Xml.Serialization.XmlElementAttribute("false", typeof(string))]
    [System.Xml.Serialization.XmlElementAttribute("integer", typeof(string), DataType="integer")]
    [System.Xml.Serialization.XmlElementAttribute("real", typeof(real))]
    [System.Xml.Serialization.XmlElementAttribute("string", typeof(string))]
    [System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemElementName")]
    public object Item {
        get {
            return this.itemField;
        }
        set {
            this.itemField = value;
        }
    }

    [System.Xml.Serialization.XmlIgnoreAttribute()]
    public ItemChoiceType1 ItemElementName {
        get {
            return this.itemElementNameField;
        }
        set {
            this.itemElementNameField = value;
        }
    }

    [System.Xml.Serialization.XmlAttributeAttribute()]
    [System.ComponentModel.DefaultValueAttribute("1.0")]
    public string version {
        get {
            return this.versionField;
        }
        set {
            this.versionField = value;
        }
    }
}

[System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1")]
[System.SerializableAttribute()]
[System.Diagnostics.DebuggerStepThroughAttribute()]
[System.ComponentModel.DesignerCategoryAttribute("code")]
[System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true)]
[System.Xml.Serialization.XmlRootAttribute(Namespace="", IsNullable=false)]
public partial class array {

    private object[] itemsField;

    private ItemChoiceType[] itemsElementNameField;

    [System.Xml.Serialization.XmlElementAttribute("date", typeof(string))]
    [System.Xml.Serialization.XmlElementAttribute("true", typeof(string))]
    [System.Xml.Serialization.XmlElementAttribute("array", typeof(array))]
    [System.Xml.Serialization.XmlElementAttribute("data", typeof(string))]
    [System.Xml.Serialization.XmlElementAttribute("dict", typeof(dict))]
    [System.Xml.Serialization.XmlElementAttribute("false", typeof(string))]
    [System.Xml.Serialization.XmlElementAttribute("integer", typeof(string), DataType="integer")]
    [System.Xml.Serialization.XmlElementAttribute("real", typeof(real))]
    [System.Xml.Serialization.XmlElementAttribute("string", typeof(string))]
    [System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemsElementName")]
    public object[] Items {
        get {
            return this.itemsField;
        }
        set {
            this.itemsField = value;
        }
    }

    [System.Xml.Serialization.XmlIgnoreAttribute()]
    public ItemChoiceType[] ItemsElementName {
        get {
            return this.itemsElementNameField;
        }
        set {
            this.itemsElementNameField = value;
        }
    }
}

[System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1")]
[System.SerializableAttribute()]
[System.Diagnostics.DebuggerStepThroughAttribute()]
[System.ComponentModel.DesignerCategoryAttribute("code")]
[System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true)]
[System.Xml.Serialization.XmlRootAttribute(Namespace="", IsNullable=false)]
public partial class dict {

    private string[] keyField;

    private object[] itemsField;

    private ItemsChoiceType[] itemsElementNameField;

    [System.Xml.Serialization.XmlElementAttribute("key", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
    public string[] key {
        get {
            return this.keyField;
        }
        set {
            this.keyField = value;
        }
    }

    [System.Xml.Serialization.XmlElementAttribute("date", typeof(string))]
    [System.Xml.Serialization.XmlElementAttribute("array", typeof(array))]
    [System.Xml.Serialization.XmlElementAttribute("data", typeof(string))]
    [System.Xml.Serialization.XmlElementAttribute("dict", typeof(dict))]
    [System.Xml.Serialization.XmlElementAttribute("false", typeof(pfalse))]
    [System.Xml.Serialization.XmlElementAttribute("integer", typeof(string), DataType="integer")]
    [System.Xml.Serialization.XmlElementAttribute("real", typeof(real))]
    [System.Xml.Serialization.XmlElementAttribute("string", typeof(string))]
    [System.Xml.Serialization.XmlElementAttribute("true", typeof(ptrue))]
    [System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemsElementName")]
    public object[] Items {
        get {
            return this.itemsField;
        }
        set {
            this.itemsField = value;
        }
    }

    [System.Xml.Serialization.XmlElementAttribute("ItemsElementName")]
    [System.Xml.Serialization.XmlIgnoreAttribute()]
    public ItemsChoiceType[] ItemsElementName {
        get {
            return this.itemsElementNameField;
        }
        set {
            this.itemsElementNameField = value;
        }
    }
}

[System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1")]
[System.SerializableAttribute()]
[System.Diagnostics.DebuggerStepThroughAttribute()]
[System.ComponentModel.DesignerCategoryAttribute("code")]
[System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true)]
[System.Xml.Serialization.XmlRootAttribute(Namespace="", IsNullable=false)]
public partial class real {

    private string[] textField;

    [System.Xml.Serialization.XmlTextAttribute()]
    public string[] Text {
        get {
            return this.textField;
        }
        set {
            this.textField = value;
        }
    }
}


public partial class pboolean
{
    public virtual Boolean Value { get { return false; } }
}

[System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1")]
[System.SerializableAttribute()]
[System.Diagnostics.DebuggerStepThroughAttribute()]
[System.ComponentModel.DesignerCategoryAttribute("code")]
[System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true)]
[System.Xml.Serialization.XmlRootAttribute(Namespace="", IsNullable=false)]
public partial class ptrue : pboolean {

    private string[] textField;

    [System.Xml.Serialization.XmlTextAttribute()]
    public string[] Text {
        get {
            return this.textField;
        }
        set {
            this.textField = value;
        }
    }

    public static explicit operator Boolean(ptrue o)
    {
        return true;
    }

    public static explicit operator Nullable<Boolean>(ptrue o)
    {
        return new Nullable<bool>(true);
    }
    
    public override Boolean Value { get { return true; } }
    
}

[System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1")]
[System.SerializableAttribute()]
[System.Diagnostics.DebuggerStepThroughAttribute()]
[System.ComponentModel.DesignerCategoryAttribute("code")]
[System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true)]
[System.Xml.Serialization.XmlRootAttribute(Namespace="", IsNullable=false)]
public partial class pfalse : pboolean {

    private string[] textField;

    [System.Xml.Serialization.XmlTextAttribute()]
    public string[] Text {
        get {
            return this.textField;
        }
        set {
            this.textField = value;
        }
    }

    public static explicit operator Boolean(pfalse o)
    {
        return false;
    }

    public static explicit operator Nullable<Boolean>(pfalse o)
    {
        return new Nullable<bool>(false);
    }

    public override Boolean Value { get { return false; } }
}
