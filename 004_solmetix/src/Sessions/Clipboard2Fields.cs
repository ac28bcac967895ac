namespace solmetix.Sessions
{
    // Types of SessionCtrl's clipboard2 fields (SessionCtrl.cs:145-151). The fields are made and
    // kept but nothing reads them yet, so the types have no members.
    public class Clipboard2Handler { }
    public class Clipboard2Catcher { }
    public class Clipboard2KibanaParam { }
    public class Clipboard2DataFmt { }
    public class Clipboard2PosInfo { }
}
