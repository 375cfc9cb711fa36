/*
 * Keeps a hierarchical key/value store in memory as a tree of MCTreeItem nodes under FRoot, and
 * persists it either as INI-like text or as a length-prefixed binary stream, chosen by
 * FBinaryMode. Callers address keys by delimiter-separated paths. OpenKey walks or creates such a
 * path and moves the shared cursor pair FCurEntry/FCurrentKey, so most public methods save the
 * current key, move, and then restore it. Text loading splits bytes into lines, and IntLoadKey
 * parses sections and infers each value's type; IntSaveKey writes a key's values before recursing
 * into its subkeys. IntLoadBinKey and IntSaveBinKey handle the binary format in the same record
 * layout.
 */
namespace MCDataTree {
  using System;
  using System.IO;
  using System.Collections;
  public class MCDataTree  {
    /// <summary>
    /// Selects the binary format in Load, Save, LoadFromStream, SaveToStream, LoadKeyFromStream and
    /// SaveKeyToStream; changing it does not convert data already on disk.
    /// </summary>
    private  bool          FBinaryMode;
    /// <summary>
    /// Comment prefix. The text parser skips lines that begin with it, ParseLine stops a line at it
    /// outside quotes, and saves write it in front of WarningMessage. An empty value turns comment
    /// detection off.
    /// </summary>
    private  string        FComment;
    /// <summary>
    /// Node the cursor points at; OpenKey keeps it in step with FCurrentKey.
    /// </summary>
    private  MCTreeItem    FCurEntry;
    /// <summary>
    /// Absolute path of the cursor, starting with the delimiter; the root is the delimiter alone,
    /// and OpenKey strips any trailing delimiter from deeper paths.
    /// </summary>
    private  string        FCurrentKey;
    private  char          FDelimiter;
    /// <summary>
    /// Separates a value name from its value in text lines, for example name=value.
    /// </summary>
    private  char          FDivChar;
    /// <summary>
    /// When false, each write method calls Save right after changing the tree.
    /// </summary>
    private  bool          FLazyWrite;
    private  bool          FModified;
    /// <summary>
    /// File used by Load and Save; while it is empty Save returns false and Loaded does nothing.
    /// </summary>
    private  string        FPath;
    private MCTreeItem    FRoot;
    /// <summary>
    /// Flat mode: OpenKey treats everything after a leading delimiter as one root-level key name.
    /// WriteBinary, WriteBool, WriteMultiString and WriteMultiWideString return false in this mode.
    /// </summary>
    private bool          FSimple;
    /// <summary>
    /// Written as the first text line, prefixed by FComment, so the loader skips it again as a
    /// comment; an empty value suppresses the line.
    /// </summary>
    public string          WarningMessage;

   /**
    * public
    *   construction
    *
    * returns nothing
    */
    public MCDataTree() {

        WarningMessage = "Automatically generated file. DO NOT MODIFY!!!";
        FRoot          = new MCTreeItem();
        FDelimiter     = '\\';
        // The root path is the delimiter alone, matching FCurEntry = FRoot on the next line.
        FCurrentKey    = "" + FDelimiter;
        FCurEntry      = FRoot;
        FLazyWrite     = true;
        FComment       = ";";
        FDivChar       = '=';
        FSimple        = false;
        FModified      = false;
        FBinaryMode    = false;
        FPath          = "";

    }


    /// <summary>
    /// Uses '.' as decimal separator and no group separator, so doubles are written and parsed the
    /// same way on any machine culture; both IntSaveKey and IntLoadKey use it, which lets 1234.5
    /// round-trip as "1234.5".
    /// </summary>
    private System.IFormatProvider getDoubleFormat() {
        System.Globalization.NumberFormatInfo result = new System.Globalization.NumberFormatInfo();
        result.NumberGroupSeparator = "";
        result.NumberDecimalSeparator = ".";
        return result;
    }

    /// <summary>
    /// Returns its argument unchanged; every binary length and integer passes through here, so the
    /// byte order on disk is whatever BinaryWriter produces.
    /// </summary>
    private int turn_int(int l) {
        return l;
    }

    /// <summary>
    /// Returns its argument unchanged; binary doubles pass through it on both read and write.
    /// </summary>
    private double turn_double(double d) {
        return d;
    }

   /**
    * private
    *
    * returns MCStringArray
    * src MCString
    */
    private byte[] Str2Data(string src) 
    {
      if (src.Length <= 4) 
        return null;

      // One byte for each two characters after the prefix: length 8 gives (8-4)/2 = 2 bytes.
      byte[] result = new byte[((src.Length - 4) / 2)];

      int i = 0;
      for (int j = 4; j < src.Length; j += 2)
      {
        try {
            result[i] = Convert.ToByte(src.Substring(j, 2), 16);
        } catch {
          return null;
        }
        i++;
      }

      return result;


    }

   /**
    * private
    *
    * returns MCString
    * s MCString
    */
    private string To2Chars(string s)
    {
     if (s.Length > 2) 
         s = s.Substring(s.Length - 2, s.Length);
     else if (s.Length < 1)
      s = "00";
     else if (s.Length == 1)
      s = "0" + s;

     return s; 

    }

   /**
    * private
    *
    * returns MCString
    * src MCStringArray
    */
    private string Data2Str(byte[] b) 
     {
       string result = "454C";

       // An empty array yields "" rather than the bare prefix; after a text save and reload, that
       // empty value parses as an empty String.
       if (b.Length < 1) return "";

       for (int i = 0; i < b.Length; i++)
          result = result + To2Chars((0 + b[i]).ToString("X"));

       return result;
    }

   /**
    * private
    *
    * returns MCString
    * F MCDataStream
    */
    private string LoadLine(BinaryReader f)
    {
        string result = "";
        while (f.PeekChar() > -1) {
            byte ch = f.ReadByte();
            if (ch == 10)
                return result;

            result = result + (char)ch;
        }
        return result;
    }


   /**
    * private
    *
    * returns nothing
    * l MCStrings
    * f MCDataStream
    */
    private void LoadListFromStream(ArrayList l, BinaryReader f) 
    {
     if ((l == null) || (f == null)) return;
     do {
       string s = LoadLine(f);
       if (s.Length > 0) l.Add(s);
     } while (! (f.PeekChar() <= -1));
    }

   /**
    * private
    *
    * returns MCStringArray
    * f MCDataStream
    * i MCInteger
    */
    private byte[] ReadAnsiString(BinaryReader f, int i) 
    {
      if (i == 0) 
        return null;

      if (i < 0) {
         i = f.ReadInt32();
         i = turn_int(i);
      }

      if (i <= 0)
       return null;

      // Checks the count before allocating, so on a seekable stream a prefix larger than the
      // remaining bytes throws EndOfStreamException instead of allocating the array.
      CheckLength(f, i);

      byte[] result = new byte[i];

      f.Read(result, 0, i);

      return result;
    }

    /// <summary>
    /// Throws when n is negative or, on a seekable stream, larger than the bytes left. On a
    /// non-seekable stream only the sign is checked.
    /// </summary>
    private void CheckLength(BinaryReader f, int n)
    {
      if (n < 0 || (f.BaseStream.CanSeek && n > f.BaseStream.Length - f.BaseStream.Position))
        throw new EndOfStreamException();
    }

   /**
    * private
    *
    * returns nothing
    * f MCDataStream
    * s MCStringArray
    * write_len MCBoolean
    */
    private void WriteAnsiString(BinaryWriter f, byte[] s, bool write_len)
    {

       if (write_len) {
          int l = 0;
          if (s != null) l = s.Length;
          l = turn_int(l);
          f.Write(l);
       }

       if ((s != null) && (s.Length > 0))
          f.Write(s, 0, s.Length);

    }

   /**
    * private
    *
    * returns MCString
    * f MCDataStream
    * i MCInteger
    */
    private string ReadWideString(BinaryReader f, int i) 
    {
      byte l,h;
      string result = "";

      if (i == 0) 
        return "";

      if (i < 0) {
         i = f.ReadInt32();
         i = turn_int(i);
      }

      if (i <= 0)
       return "";

      i /= 2;

      while (i > 0) {
          l = f.ReadByte();
          h = f.ReadByte();
          result = result +  (char)((h << 8) + l);
          i--;
      }

      return result;
    }

   /**
    * private
    *
    * returns nothing
    * f MCDataStream
    * s MCString
    * write_len MCBoolean
    */
    private void WriteWideString(BinaryWriter f, string s, bool write_len)
    {
     int l;

        l = s.Length;

        if (write_len) {
           int  ll = l * 2;
           ll = turn_int(ll);
           f.Write(ll);
        }

        if (l > 0) 
           for (int i = 0; i < l; i++)
             {char c = s[i];
              f.Write((byte)(c & 0xFF));
              f.Write((byte)(( c >> 8) & 0xFF));
             }

    }


   /**
    * private
    *
    * returns MCString
    * s MCStringArray
    */
    private string EncodeAnsiString(byte[] s)
    {
        string result = "";

        if ((s == null) || (s.Length < 1)) return result;

        for (int i = 1; i <= s.Length; i++)
            result = result + (char)s[i - 1];

        return result;
    }

   /**
    * private
    *
    * returns MCStringArray
    * s MCString
    */
    private byte[] DecodeAnsiString(string s)
    {
        if (s == null) 
          return null;

        byte[] result = new byte[s.Length];
        for (int i = 1; i <= s.Length; i++)
           result[i - 1] = (byte)(s[i - 1] & 0xFF);
        
        return result;
    }
   /**
    * private
    *
    * returns MCString
    * w MCString
    * return Utf-8 String
    */
    private string EncodeUTF8string(string w)
    {
    int c;
    string result = "\u00EF\u00BB\u00BF";

    if (w == null ) return "";

    int l = w.Length;
    for (int i = 0; i < l; i++)
    {
     c =  w[i];
     if (c <= 0x7F)
       result = result + (char)c;
     else if (c > 0x7FF) {
                           result = result + (char)(0xE0 | (c >> 12));
                           result = result + (char)(0x80 | ((c >> 6) & 0x3F));
                           result = result + (char)(0x80 | (c & 0x3F));
     } else
         {
           result = result + (char)(0xC0 | (c >> 6));
           result = result + (char)(0x80 | (c & 0x3F));
         }
    }

    return result;
    }

   /**
    * private
    *
    * returns MCString
    * s MCString  Utf-8
    * return decoded MCString
    */
    private string DecodeUTF8string(string s)
    {
    int c,c2;
    string result = "";

    if (s == null) return "";
    if (s.Length < 4) return "";

    int l = s.Length;
    int i = 3;

    while (i < l)
    {
       c = s[i] & 0xFF;
       i++;

       if ((c & 0x80) != 0)
       {
        c &= 0x3F;

           if (i > l) return result;

           if ((c & 0x20) != 0)
           {
               c2 = s[i];
               i++;

               if ((c2 & 0xC0) != 0x80) return null;

               if (i > l) return result;

               c = (c << 6) | (c2 & 0x3F);
           }

           c2 = s[i];
           i++;
           if ((c2 & 0xCC0) != 0x80) return null;

           result = result + (char)((c << 6) | (c2 & 0x3F));

           continue;
       }

       result = result + (char)c;
    }

    return result;
    }

   /**
    * private
    *
    * returns nothing
    * SL MCStrings
    * CurLine MCInteger
    * LoadInto MCString
    */
    private void IntLoadKey(ArrayList SL, int CurLine, string LoadInto)
    {
      string     S = "";
      string     STopKey;
      string     TS = "" + FDelimiter;
      string     Name = "";
      string     Value = "";
      MCTreeItem Entry;
      MCTreeItem root = FRoot;
      int        ii;
      int        i = 0;
      int        k;
      bool       Last  = false;
      bool       error = false;


      // Normalises LoadInto to end with the delimiter so section names can be appended: "\App"
      // becomes "\App\", and "[Main]" then opens "\App\Main".
      if (LoadInto == "")  LoadInto = "" + FDelimiter;

      if (LoadInto[LoadInto.Length - 1] != FDelimiter) {
        LoadInto = LoadInto + FDelimiter;
      }

      do {

       // Counts every line read, including comments and headers, and gives bare lines their name:
       // a line without a divider that is the fifth line read is stored under "5".
       i++;

       if (Value != "") Value = "";

       if (Name != "") Name = "";

       if (SL.Count <= CurLine) return;

       S = (string)SL[CurLine++];

       // A continue inside this do-while jumps to the condition, which is always true, so parsing
       // simply goes on with the next line.
       if (S == "") continue;

       if ((this.FComment != "") && (S.Substring(0,this.FComment.Length) == this.FComment)) continue;

       if (S[0] == '[') {
        error = false;

        if (S[S.Length - 1] == ']')  S = LoadInto + S.Substring(1, S.Length - 2); 
        else S=this.FDelimiter + S.Substring(1);

        // OpenKey creates the path if needed; when it fails, error makes the value lines below be
        // skipped until the next header.
        if ((S != this.FCurrentKey))
            if (! this.OpenKey(S, true)) {
                error = true;
                continue;
            }

        // TS is the section path that later lookups use; root is the node that new entries are
        // attached to.
        TS = S;
        S  = "";
        root = this.FCurEntry;
        STopKey  = ""+this.FDelimiter;
        // Moves the cursor back to the root after each header. TS is absolute whenever LoadInto
        // is, so the lookups through GetValueEntry still find the section.
        this.OpenKey(STopKey, false);
        continue;

       }

       if (error) continue;

       bool HasName = false;

       // Splits the line at the first divider outside quotes; HasName tells whether a divider was
       // found at all.
       this.ParseLine(S, ref Name, ref Value, ref HasName);
       
       if (! HasName) {
        Value = Name;
        Name  = i.ToString();
       }

       ii = -1;

       // Splits an indexed name such as "Items[2]" into Name "Items" and index 2. An unmatched
       // bracket or a non-numeric index such as "Items[x]" clears Name and leaves the index at -1.
       if (Name[Name.Length - 1] == ']') {

        k = -1;
        for (int n = 0; n < Name.Length; n++)
           if (Name[n] == '[') {
              k = n;
              break;
           }

        int j = -1;
        for (int n = k + 1; n < Name.Length ; n++)
           if (Name[n] == ']') {
              j = n;
              break;
           }


        if ((k == -1) || (j == -1)) {
            ii   = -1;
            Name = "";
        } else {
           STopKey = Name.Substring(k + 1, j - k - 1);
           Name = Name.Substring(0 ,k);
           try {
             ii = Int32.Parse(STopKey.Trim());
           } catch {
             ii = -1;
             Name = "";
           }
        }
       }


     // Looks for an existing value of that name in the current section, without moving the cursor
     // for good.
     Entry = this.GetValueEntry(TS, Name);

     if (Entry != null) 
     {
      // A plain line over an existing entry first clears the old data; an indexed line turns any
      // entry that is not already a list into an empty MultiString.
      if (ii == -1) Entry.Invalidate();
      if ((ii >= 0) && (Entry.ValueData.ValueType != evt.MultiString) && (Entry.ValueData.ValueType != evt.MultiWideString))
      {
          Entry.Invalidate();
          Entry.ValueData.ValueType = evt.MultiString;
          Entry.ValueData.MStrValue = new ArrayList();
      }
     } else {
       // A line whose name ended up empty and that matches no entry is dropped.
       if (Name == "") continue;

       Entry         = new MCTreeItem();
       Entry.ValueName   = Name;
       Name          = "";
       // The new entry is linked under the section node only through this Parent assignment;
       // nothing here adds it to a Children list.
       Entry.Parent  = root;
     }

     if (Name != "") Name = "";

     if (ii != -1)
     {
        // List items are appended in file order, so the number only matters as zero or not zero.
        // Index 0 picks MultiWideString when the value carries the UTF-8 marker, and MultiString
        // otherwise.
        bool wideUTF8 = Value != null && Value.Length > 3 && Value.Substring(0,3) == "\u00EF\u00BB\u00BF";
        bool SetType = 0 == ii;
        if (SetType) {
          if (! wideUTF8 && Entry.ValueData.ValueType != evt.MultiString) {
              Entry.Invalidate();
              Entry.ValueData.ValueType = evt.MultiString;
              Entry.ValueData.MStrValue = new ArrayList();
          } else
          if (wideUTF8 && Entry.ValueData.ValueType != evt.MultiWideString) {
              Entry.Invalidate();
              Entry.ValueData.ValueType = evt.MultiWideString;
             Entry.ValueData.MWideStrValue   = new ArrayList();
          }
        }


        if (Entry.ValueData.ValueType == evt.MultiString) 
            Entry.ValueData.MStrValue.Add(DecodeAnsiString(Value));
         else if (wideUTF8)
                 Entry.ValueData.MWideStrValue.Add(DecodeUTF8string(Value));
              else Entry.ValueData.MWideStrValue.Add(DecodeAnsiString(Value));
        continue;
     }

     // Type inference order: true/false (any case, trimmed) gives Boolean, then Int, then Double
     // with the fixed format, then the "454c" prefix gives Binary, the marker gives WideString,
     // and anything else is String. So a String saved as "42" comes back as Int, and
     // ReadWideString and ReadString still return it as text.
     STopKey = Value.ToLower().Trim();

     if ((STopKey == "false") || (STopKey == "true")) {
        Entry.ValueData.ValueType  = evt.Boolean;
        if (STopKey == "true") 
           Entry.ValueData.BoolValue = true;
        else Entry.ValueData.BoolValue = false;
        continue;
     }

        try {
         ii = Int32.Parse(Value.Trim());
         Entry.ValueData.ValueType = evt.Int;
         Entry.ValueData.IntValue = ii;
         continue;
        } catch {
        }

        try {
         double dd = Double.Parse(Value.Trim(), getDoubleFormat());
         Entry.ValueData.ValueType  = evt.Double;
         Entry.ValueData.DoubleValue = dd;
         continue;
        } catch {
        }

     if ((Value != "") && (Value.Length > 3) && (Value.ToLower().Substring(0,4) == "454c")) {
       Entry.ValueData.ValueType = evt.Binary;
       Entry.ValueData.DataValue      = Str2Data(Value);
     } else if ((Value != "") && (Value.Length > 3) && (Value.Substring(0,3) == "\u00EF\u00BB\u00BF")) {
           Entry.ValueData.ValueType = evt.WideString;
           Entry.ValueData.WideStrValue  = DecodeUTF8string(Value);
     } else {
           Entry.ValueData.ValueType = evt.String;
           Entry.ValueData.StrValue  = DecodeAnsiString(Value);
     }

     } while (!Last);
    }


   /**
    * private
    *
    * returns nothing
    * R MCDataStream
    * LoadInto MCString
    */
        private void IntLoadBinKey(BinaryReader R, string LoadInto) {
            int les;
            MCTreeItem Entry;
            MCTreeItem root = this.FRoot;
            string TS;
            string S = "";
            string STS;
            bool b;
            bool error = false;


            if (LoadInto == "") LoadInto = "" + this.FDelimiter;

            if (LoadInto[LoadInto.Length - 1] != this.FDelimiter) {
                LoadInto = LoadInto + this.FDelimiter;
            }

            // Saves the cursor, creates LoadInto to take its node as root, then moves back, so
            // only the header records below change the cursor for good.
            TS = this.FCurrentKey;

            this.OpenKey(LoadInto, true);
            root = this.FCurEntry;

            this.OpenKey(TS, false);

            while (R.PeekChar() > -1) {
                b = R.ReadBoolean();

                S = this.EncodeAnsiString(ReadAnsiString(R, -1));

                if (b) {
                    // Header names written by IntSaveBinKey are relative, such as "A\B", so they
                    // get the LoadInto prefix and become "\A\B". The first header, written for the
                    // root, has an empty name. OpenKey("") succeeds without moving, so those
                    // values go to the node the cursor already holds.
                    if ((S.Length > 0) && (S[0] != this.FDelimiter)) S = LoadInto + S;

                    if (!this.OpenKey(S, true)) {
                        error = true;
                    } else {
                        TS = S;
                        S = "";

                        root = this.FCurEntry;

                        STS = "" + this.FDelimiter;
                        this.OpenKey(STS, false);
                    }

                    continue;
                }

                Entry = this.GetValueEntry(TS, S);

                byte ValueType = R.ReadByte();

                les = R.ReadInt32();
                les = turn_int(les);

                // After a header that failed to open, the value's payload is skipped with Seek
                // using its length, which needs a seekable stream.
                if (error) {
                    R.BaseStream.Seek(les, SeekOrigin.Current);
                    continue;
                }
                if (Entry != null) {
                    // When exactly one of the incoming and the existing type is MultiString, the
                    // entry's storage is reset for the incoming type before the value is read.
                    if ((ValueType == evt.MultiString) ^ (Entry.ValueData.ValueType == evt.MultiString)) {
                        if (ValueType == evt.MultiWideString) {
                            Entry.ValueData.ValueType = evt.MultiWideString;
                            Entry.ValueData.MWideStrValue = new ArrayList();
                        } else
                            if (ValueType == evt.MultiString) {
                                Entry.ValueData.ValueType = evt.MultiString;
                                Entry.ValueData.MStrValue = new ArrayList();
                            } else
                                Entry.Invalidate();
                    }
                } else {
                    Entry = new MCTreeItem();
                    Entry.ValueName = S;
                    Entry.Parent = root;
                }


                Entry.ValueData.ValueType = ValueType;


                switch (ValueType) {
                    case evt.Boolean:

                        Entry.ValueData.BoolValue = R.ReadBoolean();
                        break;
                    case evt.Double:

                        double d = R.ReadDouble();
                        Entry.ValueData.DoubleValue = this.turn_double(d);
                        break;
                    case evt.Int:

                        int i = R.ReadInt32();
                        Entry.ValueData.IntValue = this.turn_int(i);
                        break;
                    case evt.String:
                        Entry.ValueData.StrValue = this.ReadAnsiString(R, les);
                        break;
                    case evt.WideString:
                        Entry.ValueData.WideStrValue = this.ReadWideString(R, les);
                        break;

                    // les is the total payload size; each item uses a 4-byte length plus its
                    // bytes. Items "ab" and "c" give les = (4+2)+(4+1) = 11, and the loop stops at
                    // 0. A zero-length item comes back null and is stored as an empty array.
                    case evt.MultiString:
                        if (Entry.ValueData.MStrValue != null) Entry.ValueData.MStrValue = new ArrayList();

                        while (les > 0) {
                            byte[] l = this.ReadAnsiString(R, -1) ?? new byte[0];
                            Entry.ValueData.MStrValue.Add(l);
                            les -= 4 + l.Length;
                        }
                        break;

                    case evt.MultiWideString:
                        Entry.ValueData.MWideStrValue = new ArrayList();

                        while (les > 0) {
                            STS = this.ReadWideString(R, -1);
                            Entry.ValueData.MWideStrValue.Add(STS);
                            // Each wide item uses 4 bytes of length plus 2 per char, matching the
                            // sum IntSaveBinKey writes.
                            les -= 4 + STS.Length * 2;
                        }
                        break;

                    case evt.Binary:
                        // The length is checked before the buffer is allocated, as in
                        // ReadAnsiString.
                        this.CheckLength(R, les);
                        Entry.ValueData.DataValue = new byte[les];
                        R.Read(Entry.ValueData.DataValue, 0, les);
                        break;
                }
            }
        }

   /**
    * private
    *
    * returns nothing
    * W MCDataStream
    * KeyName MCString
    * KeyEntry MCTreeItem
    */
    private void IntSaveKey(BinaryWriter W, string KeyName, MCTreeItem KeyEntry) {
     string S = "";
     int i,j;
     MCTreeItem CurEntry;

     if (KeyName.Length > 0) {
       WriteAnsiString(W, DecodeAnsiString("\n[" + KeyName + "]\n"), false);
     }

     i = 1;

     while (i <= KeyEntry.Children.Count) {
        CurEntry = (MCTreeItem)KeyEntry.Children[i - 1];
        // Entries with an empty name or a name starting with '#' are written without "name=", so
        // they reload as bare lines under a line-counter name.
        if ((CurEntry.ValueName != "") && (CurEntry.ValueName[0] != '#'))
           S = CurEntry.ValueName + FDivChar; else S = "";

        switch (CurEntry.ValueData.ValueType)
        {
         case evt.Unknown: break;
         case evt.Double: S = S + CurEntry.ValueData.DoubleValue.ToString(getDoubleFormat());
                 WriteAnsiString(W, DecodeAnsiString(S + "\n"), false);
                 break;
         case evt.Int: S  = S + CurEntry.ValueData.IntValue.ToString();
                 WriteAnsiString(W, DecodeAnsiString(S + "\n"), false);
                 break;
         // In simple mode booleans are written as 1 or 0, which reload as Int; ReadBool accepts
         // Int, so they still read back as booleans.
         case evt.Boolean: if (this.FSimple)
                  S = S + ((CurEntry.ValueData.BoolValue) ? 1 : 0);
                 else S = S + CurEntry.ValueData.BoolValue.ToString();
                 WriteAnsiString(W, DecodeAnsiString(S + "\n"), false);
                 break;
         case evt.String: S = S + this.EncodeAnsiString(CurEntry.ValueData.StrValue);
                 WriteAnsiString(W, DecodeAnsiString(S + "\n"), false);
                 break;
         case evt.WideString: 
                 S = S + this.EncodeUTF8string(CurEntry.ValueData.WideStrValue);
                 WriteAnsiString(W, DecodeAnsiString(S + "\n"), false);
                 break;
         // Each list item goes out as name[k]=value with k counting from 0, which IntLoadKey
         // reassembles in that order.
         case evt.MultiString: j = 1;

                 while (j  <= CurEntry.ValueData.MStrValue.Count) {
            WriteAnsiString(W, DecodeAnsiString(CurEntry.ValueName + "[" + (j - 1) + "]" + FDivChar + this.EncodeAnsiString((byte[])CurEntry.ValueData.MStrValue[j - 1]) + "\n"), false);
                   j++;
                 }
                 break;

         case evt.MultiWideString: j = 1;

                 while (j  <= CurEntry.ValueData.MWideStrValue.Count) {
            WriteAnsiString(W, DecodeAnsiString(CurEntry.ValueName + "[" + (j - 1) + "]" + FDivChar + this.EncodeUTF8string((string)CurEntry.ValueData.MWideStrValue[j - 1]) + "\n"), false);
                   j++;
                 }
                 break;
         case evt.Binary: S = S + Data2Str(CurEntry.ValueData.DataValue);
                 WriteAnsiString(W, DecodeAnsiString(S + "\n"), false);
                 break;
        }
       i++;
     }

     // A second pass over the children, so that every subkey section follows all of this key's
     // values.
     i = 1;

     while (i <= KeyEntry.Children.Count) {

        CurEntry = (MCTreeItem)KeyEntry.Children[i - 1];

        if (CurEntry.IsKey) {
           if (KeyName.Length > 0) IntSaveKey(W, KeyName + FDelimiter + CurEntry.ValueName, CurEntry);
            else IntSaveKey(W, CurEntry.ValueName, CurEntry);
        }
        i++;
     }

    }
   /**
    * private
    *
    * returns nothing
    * W MCDataStream
    * KeyName MCString
    * KeyEntry MCTreeItem
    */
    private void IntSaveBinKey(BinaryWriter W, string KeyName, MCTreeItem KeyEntry) {
        bool b = true;
        W.Write(b);

        WriteAnsiString(W, this.DecodeAnsiString(KeyName), true);

        int i = 1;
        int j;
        int l;
        MCTreeItem CurEntry;

        while (i <= KeyEntry.Children.Count) {
            CurEntry = (MCTreeItem)KeyEntry.Children[i - 1];

            if (CurEntry.ValueData.ValueType != evt.Unknown) {
                b = false;
                W.Write(b);
                WriteAnsiString(W, this.DecodeAnsiString(CurEntry.ValueName), true);
                W.Write(CurEntry.ValueData.ValueType);
                l = 0;

                switch (CurEntry.ValueData.ValueType) {
                    case evt.Boolean:
                        l = 1;
                        break;
                    case evt.Double:
                        l = 8;
                        break;
                    case evt.Int:
                        l = 4;
                        break;
                    case evt.String:
                        if (CurEntry.ValueData.StrValue != null)
                            l = CurEntry.ValueData.StrValue.Length;
                        else l = 0;
                        break;
                    case evt.WideString:
                        l = CurEntry.ValueData.WideStrValue.Length * 2;
                        break;
                    case evt.MultiString:
                        l = 0;

                        j = 1;
                        while (j <= CurEntry.ValueData.MStrValue.Count) {
                            l += 4 + ((byte[])CurEntry.ValueData.MStrValue[j - 1]).Length;
                            j++;
                        }
                        break;
                    case evt.MultiWideString:
                        l = 0;
                        j = 1;
                        while (j <= CurEntry.ValueData.MWideStrValue.Count) {
                            l += 4 + ((string)CurEntry.ValueData.MWideStrValue[j - 1]).Length * 2;
                            j++;
                        }
                        break;
                    case evt.Binary:
                        if (CurEntry.ValueData.DataValue == null) l = 0;
                        else l = CurEntry.ValueData.DataValue.Length;
                        break;
                }

                int llc = this.turn_int(l);
                W.Write(llc);

                switch (CurEntry.ValueData.ValueType) {
                    case evt.Boolean:
                        W.Write(CurEntry.ValueData.BoolValue);
                        break;
                    case evt.Double:
                        double dc = this.turn_double(CurEntry.ValueData.DoubleValue);
                        W.Write(dc);
                        break;
                    case evt.Int:
                        int ic = this.turn_int(CurEntry.ValueData.IntValue);
                        W.Write(ic);
                        break;
                    case evt.String:
                        this.WriteAnsiString(W, CurEntry.ValueData.StrValue, false);
                        break;
                    case evt.WideString:
                        this.WriteWideString(W, CurEntry.ValueData.WideStrValue, false);
                        break;
                    case evt.MultiString:
                        j = 1;
                        while (j <= CurEntry.ValueData.MStrValue.Count) {
                            this.WriteAnsiString(W, (byte[])CurEntry.ValueData.MStrValue[j - 1], true);
                            j++;
                        }
                        break;
                    case evt.MultiWideString:
                        j = 1;
                        while (j <= CurEntry.ValueData.MWideStrValue.Count) {
                            this.WriteWideString(W, (string)CurEntry.ValueData.MWideStrValue[j - 1], true);
                            j++;
                        }
                        break;
                    case evt.Binary:
                        // BinaryWriter.Write(byte[]) writes the raw bytes with no prefix; the
                        // length was already written above.
                        W.Write(CurEntry.ValueData.DataValue);
                        break;
                }
            }
            i++;
        }

        i = 1;
        while (i <= KeyEntry.Children.Count) {
            CurEntry = (MCTreeItem)KeyEntry.Children[i - 1];
            if (CurEntry.IsKey) {
                if (KeyName != "") {
                    IntSaveBinKey(W, KeyName + this.FDelimiter + CurEntry.ValueName, CurEntry);
                } else {
                    IntSaveBinKey(W, CurEntry.ValueName, CurEntry);
                }

            }
            i++;
        }
    }

   /*
    * protected
    *
    * returns MCTreeItem
    * Key MCString
    * ValueName MCString
    * Searches for the entry in the current collection represented by aKey.
    */
    protected MCTreeItem GetValueEntry(string Key, string ValueName)
    {

     string TempKey = this.FCurrentKey;

     MCTreeItem CurEntry = null;

     if (this.OpenKey(Key, false)) {
      if (ValueName != "")
         CurEntry = this.FCurEntry.GetValue(ValueName);
       else
        if (this.FCurEntry != this.FRoot)
           CurEntry = this.FCurEntry;
     }

     this.OpenKey(TempKey, false);

     return CurEntry;

    }

   /**
    * protected
    *
    * returns nothing
    * S MCString
    * Name MCString
    * Value MCString
    * HasName MCBoolean
    * MCDataTree splits a line into a Name and Value component. parses a line into value (and name component if HasName is TRUE).
    */
    protected void ParseLine(string S, ref string Name, ref string Value, ref bool HasName)
    {
        bool inString = false;
        bool valPart = false;

        Name = "";
        Value = "";

        for (int i = 0; i < S.Length; i++) {
            if (inString) {
                if (S[i] == '\"') inString = false;

                if (valPart) Value = Value + S[i];
                else Name = Name + S[i];

                continue;
            }

            if (S[i] == '\"')  inString = true;

            // The comment prefix is tested at every position outside quotes; Substring clamps at
            // the end of the line so a short tail cannot throw.
            if ((this.FComment != "") && (this.FComment == MCDataTree.Substring(S,i, this.FComment.Length))) break;

            // Only the first divider splits, so "a=b=c" gives Name "a" and Value "b=c".
            if ((S[i] == this.FDivChar) && (!valPart)) {
                valPart = true;
                continue;
            }

            if (valPart) Value = Value + S[i];
            else Name = Name + S[i];
        }

        // False means the line had no divider, and the whole text is in Name.
        HasName = valPart;
    }


   /**
    * public
    *
    * returns MCBoolean
    */
    public bool Clear()
    {

        this.FRoot.Children.Clear();

        this.FCurrentKey = "" + this.FDelimiter;
        this.FCurEntry = this.FRoot;
        this.FModified = true;

        return true;
    }

   /**
    * public
    *
    * returns MCBoolean
    * Key MCString
    */
    public bool ClearKey(string Key)
    {
     MCTreeItem CurEntry = this.GetValueEntry(Key, "");

     if ((CurEntry != null) && (CurEntry.IsKey)) {
      CurEntry.Children.Clear();

      if (! FLazyWrite) this.Save();

      this.FModified = true;
      return true;
     }


  return false;
    }

   /**
    * public
    *
    * returns MCTreeItem
    * Key MCString
    * ValueName MCString
    */
    public MCTreeItem CreateValue(string Key, string ValueName)
    {
     string S = FCurrentKey;

     if (OpenKey(Key, true)) {
       MCTreeItem E = GetValueEntry(Key, ValueName);

       if (E == null) {
          E = new MCTreeItem();
          E.ValueName = ValueName;
          E.Parent = FCurEntry;
       } else  E.Invalidate();

       FModified = true;

       E.ValueData.ValueType = evt.Unknown;

       return E;
     }

     this.OpenKey(S, false);

     return null;
    }

   /**
    * public
    *
    * returns MCBoolean
    * Key MCString
    * ValueName MCString
    */
    public bool Delete(string Key, string ValueName)
    {
     MCTreeItem E = this.GetValueEntry(Key, ValueName);

     if ((E != null) && (E != this.FRoot)) {
          if (this.FCurEntry == E) {
            this.FCurEntry = E.Parent;

            for (int i=this.FCurrentKey.Length-1;i>=0;i--)
                if (this.FCurrentKey[i] == this.FDelimiter) {
                  this.FCurrentKey = this.FCurrentKey.Substring(0, i);
                  break;
                }
          }

          E.Parent.Children.Remove(E);
          this.FModified = true;
          return true;
     }

      return false;
    }

   /**
    * public
    *
    * returns MCBoolean
    * Key MCString
    * stringArray MCStrings
    */
    public bool EnumSubKeys(string Key, ArrayList Strings)
    {
     string S = this.FCurrentKey;

     if (this.OpenKey(Key, false)) {

 IEnumerator myEnumerator = this.FCurEntry.Children.GetEnumerator();
        while ( myEnumerator.MoveNext() ) 
         if (((MCTreeItem)myEnumerator.Current).IsKey)
           Strings.Add(((MCTreeItem)myEnumerator.Current).ValueName);

        this.OpenKey(S, false);
        return true;
     }

     this.OpenKey(S, false);

     return false;

    }

   /**
    * public
    *
    * returns MCBoolean
    * Key MCString
    * StringArray MCStringArray
    */
    public bool EnumValues(string Key, ArrayList Strings)
    {
     string TempKey = this.FCurrentKey;

     if (this.OpenKey(Key, false)) {

 IEnumerator myEnumerator = this.FCurEntry.Children.GetEnumerator();
        while ( myEnumerator.MoveNext() ) 
         if (! ((MCTreeItem)myEnumerator.Current).IsKey)
           Strings.Add(((MCTreeItem)myEnumerator.Current).ValueName);

      this.OpenKey(TempKey, false);
      return true;
     }

     this.OpenKey(TempKey, false);

     return false;
    }

   /**
    * public
    *
    * returns MCString
    * Key MCString
    */
    public string FullKey(string Key)
    {
     string result = Key;

     if ((Key == "") || (Key[0] != this.FDelimiter)) {
         if (this.FCurrentKey == "" + this.FDelimiter)
            result = this.FDelimiter + Key;
          else result = this.FCurrentKey + this.FDelimiter + Key;
     }

     if ((result.Length > 1) && (result[result.Length - 1] == this.FDelimiter)) result = result.Substring(0, result.Length - 1);

     return result;

    }

   /**
    * public
    *
    * returns MCDataType
    * Key MCString
    * ValueName MCString
    */
    public int GetValueType(string Key, string ValueName)
    {
     MCTreeItem E = GetValueEntry(Key, ValueName);

     if (E != null) return E.ValueData.ValueType;

     return evt.Unknown;
    }

   /**
    * public
    *
    * returns MCBoolean
    * Key MCString
    */
    public bool KeyExists(string Key)
    {
     string TempKey = this.FCurrentKey;

     bool   result = this.OpenKey(Key, false);

     this.OpenKey(TempKey, false);

     return result;

    }

   /**
    * public
    *
    * returns nothing
    * Stream MCFileStream
    */
    public void LoadFromStream(FileStream Stream) 
    {

      this.BeforeLoad();

      try {

      this.FRoot.Children.Clear();

      this.FCurrentKey = "" + this.FDelimiter;
      this.FCurEntry = this.FRoot;
 


      if (this.FBinaryMode) {
          BinaryReader F = new BinaryReader(Stream);

          this.IntLoadBinKey(F, "" + this.FDelimiter);
      } else
          {
          ArrayList F = new ArrayList();

          BinaryReader FF = new BinaryReader(Stream);

          this.LoadListFromStream(F, FF);

          this.IntLoadKey(F, 0, "" + this.FDelimiter);
         
      }

      } finally {

        this.AfterLoad();

      }


    }

   /**
    * public (
    *
    * returns nothing)
    * Stream MCFileStream
    */
    public void SaveToStream(FileStream Stream) 
    {

      this.BeforeSave();

      try {

      if (this.FBinaryMode) {
          BinaryWriter F = new BinaryWriter(Stream);
          this.IntSaveBinKey(F, "", this.FRoot);
      } else {
          BinaryWriter F = new BinaryWriter(Stream);

          if (this.WarningMessage != "") this.WriteAnsiString(F, this.DecodeAnsiString(this.FComment + this.WarningMessage + "\n"), false);

          this.IntSaveKey(F, "", this.FRoot);
      }

      this.FModified = false;

      } finally {

         this.AfterSave();

      }
     }

   /**
    * public
    *
    * returns MCBoolean
    */
    public bool Load()
    {
     FileStream F = null;
     ArrayList FF = null;

     bool result = false;

      this.BeforeLoad();

      try {

      this.FRoot.Children.Clear();

      this.FCurrentKey = "" + this.FDelimiter;
      this.FCurEntry = this.FRoot;

      F = File.OpenRead(this.FPath);

    try {


     if (F != null) {
          if (this.FBinaryMode) {
              BinaryReader FFF = new BinaryReader(F);
              this.IntLoadBinKey(FFF, "" + this.FDelimiter);
          } else {
              FF = new ArrayList();

              BinaryReader FFF = new BinaryReader(F);

              this.LoadListFromStream(FF, FFF);

              this.IntLoadKey(FF, 0, "" + this.FDelimiter);
         
          }
     }

     result = true;
      
     } finally {
         F.Close();
     }
      
      } finally {

         this.AfterLoad();

      }

      return result;

}

   /*
    * public
    *
    * returns nothing 
    */
    public void Loaded() 
 {
     if (this.FPath !="")
         try { this.Load(); } catch {}
 }


   /**
    * public
    *
    * returns MCBoolean
    * Key MCString
    * ValueName MCString
    * NewKey MCString
    */
    public bool MoveEntry(string Key, string ValueName, string NewKey)
    {
     MCTreeItem CurEntry,NewEntry;

     string TempKey = this.FCurrentKey;

     if (this.OpenKey(Key, false)) {
         CurEntry = this.FCurEntry.GetValue(ValueName);

         if ((CurEntry != null) && this.OpenKey(NewKey, false)) {
          NewEntry = this.FCurEntry;

          CurEntry.Parent = NewEntry;

          this.OpenKey(TempKey, false);
          return true;
         }
     }

     this.OpenKey(TempKey, false);

     return false;

    }

   /**
    * public
    *
    * returns MCBoolean
    * Key MCString
    * ValueName MCString
    * NewTree MCDataTree
    * NewKey MCString
    * CopySubKeys MCBoolean
    * CopyValue MCBoolean
    */
    public bool CopyToDataTree(string Key, string ValueName, MCDataTree NewTree, string NewKey, bool CopySubKeys,  bool CopyValue)
    {
     MCTreeItem   E,NE;
     bool result = true;

     if ((Key == this.FDelimiter.ToString()) && (ValueName == "")) {
       E = this.FRoot;
     } else {
       E = this.GetValueEntry(Key, ValueName);
     }

     if (E != null) {
       NE = NewTree.CreateValue(NewKey, ValueName);

       if (NE != null)
        result = result && NE.DubFrom(E, CopySubKeys, CopyValue);

     }

     return result;

    }

   /**
    * public
    *
    * returns MCBoolean
    * Key MCString
    * ValueName MCString
    * NewKey MCString
    * CopySubKeys MCBoolean
    * CopyValue MCBoolean
    */
    public bool CopyEntry(string Key, string ValueName, string NewKey, bool CopySubKeys,  bool CopyValue)
    {
    return this.CopyToDataTree(Key,ValueName,this,NewKey,CopySubKeys, CopyValue);
    }

   /**
    * public
    *
    * returns MCBoolean
    * aKey MCString
    * CanCreate MCBoolean
    * Opens a key in the collection represented by aKey.
    */
    public bool OpenKey(string aKey, bool CanCreate)
    {
     MCTreeItem Root;
     string     _Key;
     int        TP;

     //if no key - return current pos
     if (aKey == "") return true;

     //key not changed - noneed to do anything
     if (aKey.ToLower().Trim() == FCurrentKey.ToLower().Trim()) return true;

     //Key name
     string Key = aKey;

     //If mode is simple 
     if (FSimple) { 
       //set current position to root
       this.FCurEntry = FRoot;

       //keyname not we want
       this.FCurrentKey = "" + this.FDelimiter;

       //if key starts with delimiter ommit it
       if (Key[0] == this.FDelimiter) Key = Key.Substring(1);

       //find key in root
       Root = this.FRoot.GetValue(Key);

       //if we found a Root
       if (Root != null) {
        //set it current
        this.FCurEntry = Root;
        //keyname we want
        this.FCurrentKey = this.FDelimiter + Key;
        return true;
       } else
       //see if it should be created
       if (CanCreate) {
         //yes - create it
         Root          = new MCTreeItem();
         // In simple mode the whole rest of the key, delimiters included, becomes one child of the
         // root.
         Root.IsKey    = true;
         Root.ValueName    = Key;
         Root.Parent   = this.FRoot; //putin root
         this.FModified= true;

         //and set it current
         this.FCurEntry = Root;
         //set current position to it
         this.FCurrentKey = this.FDelimiter + Key;
        return true;
       } 
       //no - return false
       return false;
     } //SIMPLE

     //if key starts with delimiter


     if ((Key.Length > 0) && (Key[0] == this.FDelimiter)) {
       //set current Position to root
       this.FCurEntry = this.FRoot;

       //keyname we want
       this.FCurrentKey = "" + this.FDelimiter;

       //Parent node for search is Root
       Root = this.FRoot;

       //ommit delimit char
       Key = Key.Substring(1);
     } else {
       //Parent for search node is current 
       Root = this.FCurEntry;

       //if current key is not in the root
       if (this.FCurrentKey != "" + this.FDelimiter)
         //then append delimiter
         this.FCurrentKey = this.FCurrentKey + this.FDelimiter;
     }



     //if key is empty set current at the root
     if (Key.Length < 1) return true;

     //if key ends with delimiter - ommit it
     if (Key[Key.Length - 1] == this.FDelimiter) Key = Key.Substring(0, Key.Length - 1);

     // Consumes one segment per pass: "B\C" gives "B" and leaves "C", then "C" leaves "".
     do {
       //find delimit char in keyname
       TP = -1;

       for (int i = 0; i < Key.Length; i++)
          if (Key[i] == this.FDelimiter)
          {
            TP = i;
            break;
          }

       // An empty segment, as in "A\\B", fails the whole call.
       if (TP > -1) {
           //key name in current subkey
           _Key = Key.Substring(0,TP);

           //cannot be empty
           if (_Key.Length < 1) return false;

          //ommit delimit char
          Key = Key.Substring(TP + 1);
       } else {
           //keyname is what is is
           _Key = Key;
           //ommit something
           Key = "";
       }


       //search for subkey in root Key
       Root = Root.GetValue(_Key);

       //if subkey is not exists
       if (Root == null)
       {
         //but we can create it
         if (CanCreate) 
           {
             //bild current key string
             this.FCurrentKey = this.FCurrentKey + _Key + this.FDelimiter;
             //create key
             Root = new MCTreeItem();
             Root.IsKey = true;
             Root.ValueName = _Key;
             // A new key hangs under the node of the previous segment, which FCurEntry holds at
             // this point.
             Root.Parent  = this.FCurEntry;
             this.FModified = true;
            } else
            //sorry, can't be done
            return false;
       } else
           //if found root is not a key
           if (! Root.IsKey) {
             //but we again can create it
             if (CanCreate) {
               //make root a key
               Root.IsKey = true;
               // A promoted value keeps its ValueData; only IsKey changes.
               this.FModified = true;
               //and bild current key string
               this.FCurrentKey = this.FCurrentKey + _Key + this.FDelimiter;
             } else
               //sorry, impossable
               return false;
         } else 
           //just bild current key string and go at
           this.FCurrentKey = this.FCurrentKey + _Key + this.FDelimiter;

        //set current position where we are
        this.FCurEntry = Root;

     } while (Key.Length >= 1);

     //drop the delimiter left after the last key name
     if (this.FCurrentKey.Length > 1)
         if (this.FCurrentKey[this.FCurrentKey.Length - 1] == this.FDelimiter)
           this.FCurrentKey = this.FCurrentKey.Substring(0, this.FCurrentKey.Length - 1);

     return true;

    }

    /// <summary>
    /// Last segment of the full path: "\A\B" gives "B", and the root gives "".
    /// </summary>
    public string OwnKey(string Key)
    {

     string Result = this.FullKey(Key);

     int L = Result.Length;

     int P = -1;

     for (int i = L - 1; i >= 0; i--)
      if (Result[i] == this.FDelimiter) {
         P = i;
         break;
      }

     if (P < 0) return Result;

     Result = Result.Substring(P + 1);

     return Result;

    }

    /// <summary>
    /// Full path up to its last delimiter: "\A\B" gives "\A".
    /// </summary>
    public string ParentKey(string Key)
    {

     string Result  = this.FullKey(Key);

     int L = Result.Length;

     int P = -1;

     for (int i = L - 1; i >= 0; i--)
      if (Result[i] == this.FDelimiter) {
         P = i;
         break;
      }

     if (P < 0) return "" + this.FDelimiter;

     Result = Result.Substring(0, P);

     return Result;

    }

   /**
    * public
    *
    * returns MCBoolean
    * Key MCString
    * ValueName MCString
    * DefValue MCBoolean
    * Value MCBoolean
    * Reads MCBoolean value from the data tree.
    */
    public bool ReadBool(string Key, string ValueName, bool DefValue, ref bool Value)
    {
    MCTreeItem Entry;

     Value = DefValue;
     Entry = this.GetValueEntry(Key, ValueName);

     if (Entry != null) {
       if (Entry.ValueData.ValueType == evt.Boolean) { 
            Value = Entry.ValueData.BoolValue;
            return true;
       }

       if (Entry.ValueData.ValueType == evt.Int) {
            Value = (Entry.ValueData.IntValue != 0);
            return true;
       }
     }

      return false;
    }

   /**
    * public
    *
    * returns MCBoolean
    * Key MCString
    * ValueName MCString
    * DefValue MCInteger
    * Value MCInteger
    */
    public bool ReadInteger(string Key, string ValueName, int DefValue, ref int Value)
    {
     MCTreeItem Entry;

     Entry = this.GetValueEntry(Key, ValueName);

     if (Entry != null) {
       if (Entry.ValueData.ValueType == evt.Int) {
           Value = Entry.ValueData.IntValue;
           return true;
       } else {
        try {
        if (Entry.ValueData.ValueType == evt.String)
           Value = System.Convert.ToInt32(this.EncodeAnsiString(Entry.ValueData.StrValue),10);
        else if (Entry.ValueData.ValueType == evt.WideString)
               Value = System.Convert.ToInt32(Entry.ValueData.WideStrValue,10);
             else Value = DefValue;
        } catch { Value = DefValue; }
       }
     } else Value = DefValue;

      return false;
    }

   /**
    * public
    *
    * returns MCBoolean
    * Key MCString
    * ValueName MCString
    * Strings MCStrings
    */
    public bool ReadMultiString(string Key, string ValueName, ArrayList Strings)
    {
     MCTreeItem Entry;

     Entry = this.GetValueEntry(Key, ValueName);

     if ((Entry != null) && (Entry.ValueData.ValueType == evt.MultiString))
     {
       if (Strings != null) Strings.AddRange(Entry.ValueData.MStrValue);

       return true;
     }

      return false;
    }

   /**
    * public
    *
    * returns MCBoolean
    * Key MCString
    * ValueName MCString
    * Strings MCStrings
    */
    public bool ReadMultiWideString(string Key, string ValueName, ArrayList Strings)
    {
     MCTreeItem Entry;

     Entry = this.GetValueEntry(Key, ValueName);

     if ((Entry != null) && (Entry.ValueData.ValueType == evt.MultiWideString))
     {
       if (Strings != null) Strings.AddRange(Entry.ValueData.MWideStrValue);

       return true;
     }

      return false;
    }

   /**
    * public
    *
    * returns MCBoolean
    * Key MCString
    * ValueName MCString
    * DefValue MCString
    * Value MCString
    */
    public bool ReadWideString(string Key, string ValueName, string DefValue, ref string Value)
    {
     MCTreeItem Entry;

     Entry = this.GetValueEntry(Key, ValueName);

     if (Entry != null) {

      if (Entry.ValueData.ValueType == evt.MultiString) {
         Value = String.Join(Environment.NewLine, Array.ConvertAll<byte[], string>((byte[][])Entry.ValueData.MStrValue.ToArray(typeof(byte[])), this.EncodeAnsiString));
         return true; 
      } else if (Entry.ValueData.ValueType == evt.MultiWideString) {
         Value = String.Join(Environment.NewLine, (string[])Entry.ValueData.MWideStrValue.ToArray(typeof(string)));
         return true; 
      } else if (Entry.ValueData.ValueType == evt.String) {
         Value = this.EncodeAnsiString(Entry.ValueData.StrValue);
         return true;
      } else if (Entry.ValueData.ValueType == evt.WideString) {
         Value = Entry.ValueData.WideStrValue;
         return true;
      } else 
             if (Entry.ValueData.ValueType == evt.Int) {
         Value = Entry.ValueData.IntValue.ToString();
         return true;
      } else 
             if (Entry.ValueData.ValueType == evt.Boolean) {
         Value = (Entry.ValueData.BoolValue) ? "true" : "false";
         return true;
      } else
             if (Entry.ValueData.ValueType == evt.Binary) {
         Value = this.Data2Str(Entry.ValueData.DataValue);
         return true;
      }
     }

     Value = DefValue;

      return false;
    }

   /**
    * public
    *
    * returns MCBoolean
    * Key MCString
    * ValueName MCString
    * DefValue MCStringArray
    * Value MCStringArray
    */
    public bool ReadString(string Key, string ValueName, byte[] DefValue, ref byte[] Value)
    {
    string S = "";

     if (this.ReadWideString(Key, ValueName, "", ref S)) {
       Value =  this.DecodeAnsiString(S);
       return true;
     }
     Value = DefValue;

      return false;
    }

   /**
    * public
    *
    * returns MCBoolean
    * Key MCString
    * ValueName MCString
    * DefValue MCDouble
    * Value MCDouble
    */
    public bool ReadDouble(string Key, string ValueName, double DefValue, ref double Value)
    {
     MCTreeItem Entry;

     Entry = this.GetValueEntry(Key, ValueName);

     if (Entry != null) {
       if (Entry.ValueData.ValueType == evt.Double) {
          Value = Entry.ValueData.DoubleValue;
          return true;
       } else {
        try {
        if (Entry.ValueData.ValueType == evt.String) 
          Value = Convert.ToDouble(this.EncodeAnsiString(Entry.ValueData.StrValue), getDoubleFormat());
        else 
            if (Entry.ValueData.ValueType == evt.WideString)
          Value = Convert.ToDouble(Entry.ValueData.WideStrValue, getDoubleFormat());
        else
            if (Entry.ValueData.ValueType == evt.Int)
           Value = Entry.ValueData.IntValue;
        else   
           Value = DefValue;
        } catch { Value = DefValue; }
       }    
      } else Value = DefValue;

      return false;
    }

   /**
    * public
    *
    * returns MCBoolean
    * Key MCString
    * ValueName MCString
    * Buffer MCBuffer
    */
    public bool ReadBinary(string Key, string ValueName, ref byte[] Buffer)
    {
    MCTreeItem E = GetValueEntry(Key, ValueName);

    if ((E != null) && (E.ValueData.ValueType == evt.Binary)) {
       Buffer = E.ValueData.DataValue;
       return true;
    }

     return false;
    }

   /**
    * public
    *
    * returns MCBoolean
    * Key MCString
    * NewName MCString
    */
    public bool RenameKey(string Key, string NewName)
    {
     MCTreeItem Entry;

     Entry = this.GetValueEntry(Key, "");

     if ((Entry != null) && (Entry != this.FRoot)) {
       if (NewName.IndexOf(FDelimiter) >= 0) return false;
       if (KeyExists(Key.Substring(0, Key.LastIndexOf(this.FDelimiter) + 1) + NewName)) return false;
       Entry.ValueName = NewName;
       this.FModified = true;
       return true;
     }

     return false;

    }

   /**
    * public
    *
    * returns MCBoolean
    * Key MCString
    * ValueName MCString
    * NewName MCString
    */
    public bool RenameValue(string Key, string ValueName, string NewName)
    {
     MCTreeItem Entry;

     Entry = this.GetValueEntry(Key, ValueName);

     if ((Entry != null) && (Entry != this.FRoot)) {
       if (this.GetValueEntry(Key, NewName) != null) return false;
       if (NewName.IndexOf(FDelimiter) >= 0) return false;
       Entry.ValueName = NewName;
       this.FModified = true;
       return true;
     } 

     return false;

    }

   /**
    * public
    *
    * returns MCBoolean
    */
    public bool Save()
    {
     FileStream TempStream = null;
     bool result = false;
     
     //if path is empty return - cannot save 
     if (String.IsNullOrEmpty(FPath)) return false;

     //actio before save
     BeforeSave();

     //open file for writing
     try {
      // File.OpenWrite does not truncate an existing file, which is why the file length is cut to
      // the write position before closing: otherwise a shorter save would leave the old tail
      // behind.
      TempStream = File.OpenWrite(this.FPath);

     try {

      if (this.FBinaryMode) {
          BinaryWriter TempFile = new BinaryWriter(TempStream);
          this.IntSaveBinKey(TempFile, "", this.FRoot);
          TempFile.Flush();
      } else {
          BinaryWriter TempFile = new BinaryWriter(TempStream);

          if (this.WarningMessage != "") this.WriteAnsiString(TempFile, this.DecodeAnsiString(this.FComment + this.WarningMessage + "\n"), false);

          this.IntSaveKey(TempFile, "", this.FRoot);

          TempFile.Flush();
      }

      this.FModified = false;
      result = true;

     } finally {
           TempStream.SetLength(TempStream.Position);
           TempStream.Close();
     }

    } finally {
        //action after save
        this.AfterSave();
    }
    return result;
    }

   /**
    * public
    *
    * returns nothing
    * Key MCString
    * ValueName MCString
    * NewType MCDataType
    */
    public void SetValueType(string Key, string ValueName, byte NewType)
    {
     MCTreeItem TempEntry= this.CreateValue(Key, ValueName);

     if (TempEntry != null) {
         TempEntry.Invalidate();
         TempEntry.ValueData.ValueType = NewType;

        if (NewType == evt.MultiString)
          TempEntry.ValueData.MStrValue   = new ArrayList();

        if (NewType == evt.MultiWideString)
          TempEntry.ValueData.MWideStrValue   = new ArrayList();

     }

      this.FModified = true;

    }

   /**
    * public
    *
    * returns MCInteger
    * Key MCString
    * Amount "of keys in the given key"
    */
    public int SubKeysCount(string Key)
    {

    int result = -1;
    ArrayList List = new ArrayList();

     if (this.EnumSubKeys(Key, List)) result = List.Count;

     return result;

    }

   /**
    * public
    *
    * returns MCBoolean
    * Key MCString
    * ValueName MCString
    * Determines if a value name exists within a specified collection.
    */
    public bool ValueExists(string Key, string ValueName)
    {
    string TempKey = this.FCurrentKey;
    MCTreeItem E;

    bool result = false;
        if (this.OpenKey(Key, false)) {
          E = this.FCurEntry.GetValue(ValueName);
          if ((E != null) && (! E.IsKey)) result = true;
        }

        this.OpenKey(TempKey, false);

        return result;
    }

   /**
    * public
    *
    * returns MCInteger
    * Key MCString
    * The number of values, within a specified collection.
    */
    public int ValuesCount(string Key)
    {

    int result = -1;
    ArrayList List = new ArrayList();

     if (this.EnumValues(Key, List))
         result = List.Count;

     return result;

    }

   /**
    * public
    *
    * returns MCBoolean
    * Key MCString
    * ValueName MCString
    * Buffer MCBuffer
    * BufferLen MCInteger
    */
    public bool WriteBinary(string Key, string ValueName,  byte[] Buffer, int BufferLen)
    {
     if (this.FSimple) return false;

     string TempKey = this.FCurrentKey;

     if (! this.OpenKey(Key, true)) {
      this.OpenKey(TempKey, false);
      return false;
     }


     // An empty key makes CreateValue use the key opened just above.
     MCTreeItem E = this.CreateValue("", ValueName);

     E.ValueData.ValueType = evt.Binary;
     E.ValueData.DataValue = Buffer;

     this.FModified = true;

     if (! this.FLazyWrite) this.Save();

     this.OpenKey(TempKey, false);

     return true;

    }

   /**
    * public
    *
    * returns MCBoolean
    * Key MCString
    * ValueName MCString
    * Value MCBoolean
    */
    public bool WriteBool(string Key, string ValueName, bool Value)
{
     if (this.FSimple) return false;

     string TempKey = this.FCurrentKey;

     if (! this.OpenKey(Key, true)) {
       this.OpenKey(TempKey, false);
       return false;
     }

     MCTreeItem E =  this.CreateValue("", ValueName);

     E.ValueData.ValueType = evt.Boolean;
     E.ValueData.BoolValue = Value;

     this.FModified = true;

     if (! this.FLazyWrite) this.Save();

     this.OpenKey(TempKey, false);

     return true;

    }

   /**
    * public
    *
    * returns MCBoolean
    * Key MCString
    * ValueName MCString
    * Value MCDouble
    */
    public bool WriteDouble(string Key, string ValueName, double Value)
    {
     string TempKey = this.FCurrentKey;

     if (! this.OpenKey(Key, true)) {
      this.OpenKey(TempKey, false);
      return false;
     }


     MCTreeItem E = this.CreateValue("", ValueName);

     E.ValueData.ValueType = evt.Double;
     E.ValueData.DoubleValue = Value;

     this.FModified = true;

     if (! this.FLazyWrite) this.Save();
     this.OpenKey(TempKey, false);

     return true;

    }

   /**
    * public
    *
    * returns MCBoolean
    * Key MCString
    * ValueName MCString
    * Value MCInteger
    */
    public bool WriteInteger(string Key, string ValueName, int Value)
    {
     string TempKey = this.FCurrentKey;

     if (! this.OpenKey(Key, true)) {
      this.OpenKey(TempKey, false);
      return false;
     }

     MCTreeItem E = this.CreateValue("", ValueName);

     E.ValueData.ValueType = evt.Int;
     E.ValueData.IntValue = Value;

     this.FModified = true;

     if (! this.FLazyWrite) this.Save();

     this.OpenKey(TempKey, false);

     return true;

    }

   /**
    * public
    *
    * returns MCBoolean
    * Key MCString
    * ValueName MCString
    * Strings MCStrings
    */
    public bool WriteMultiString(string Key, string ValueName, ArrayList Strings)
{
     if (this.FSimple) return false;

     string TempKey = this.FCurrentKey;

     if (! this.OpenKey(Key, true)) {
       this.OpenKey(TempKey, false);
       return false;
     }

     MCTreeItem E =  this.CreateValue("", ValueName);


     E.ValueData.ValueType = evt.MultiString;
     E.ValueData.MStrValue     = new ArrayList();
     E.ValueData.MStrValue     = (ArrayList)Strings.Clone();

     this.FModified = true;

     if (! this.FLazyWrite) this.Save();

     this.OpenKey(TempKey, false);

     return true;

    }

   /**
    * public
    *
    * returns MCBoolean
    * Key MCString
    * ValueName MCString
    * Strings MCStrings
    */
    public bool WriteMultiWideString(string Key, string ValueName, ArrayList Strings)
{
     if (this.FSimple) return false;

     string TempKey = this.FCurrentKey;

     if (! this.OpenKey(Key, true)) {
       this.OpenKey(TempKey, false);
       return false;
     }

     MCTreeItem E =  this.CreateValue("", ValueName);

     E.ValueData.ValueType = evt.MultiWideString;
     E.ValueData.MWideStrValue = new ArrayList();
     E.ValueData.MWideStrValue = (ArrayList)Strings.Clone();

     this.FModified = true;

     if (! this.FLazyWrite) this.Save();

     this.OpenKey(TempKey, false);

     return true;

    }

   /**
    * public
    *
    * returns MCBoolean
    * Key MCString
    * ValueName MCString
    * Value MCStringArray
    */
    public bool WriteString(string Key, string ValueName, byte[] Value)
    {
     string TempKey = this.FCurrentKey;

     if (! this.OpenKey(Key, true)) {
       this.OpenKey(TempKey, false);
       return false;
     }

     MCTreeItem E =  this.CreateValue("", ValueName);

     E.ValueData.ValueType = evt.String;
     E.ValueData.StrValue = new byte[Value.Length];
     Array.Copy(Value, Value.GetLowerBound(0), E.ValueData.StrValue, E.ValueData.StrValue.GetLowerBound(0), Value.Length);

     this.FModified = true;

     if (! this.FLazyWrite) this.Save();

     this.OpenKey(TempKey, false);

     return true;

    }

   /**
    * public
    *
    * returns MCBoolean
    * Key MCString
    * ValueName MCString
    * Value MCString
    */
    public bool WriteWideString(string Key, string ValueName, string Value)
{

     string TempKey = this.FCurrentKey;

     if (! this.OpenKey(Key, true)) {
       this.OpenKey(TempKey, false);
       return false;
     }

     MCTreeItem E =  this.CreateValue("", ValueName);

     E.ValueData.ValueType = evt.WideString;
     E.ValueData.WideStrValue = Value;

     this.FModified = true;

     if (! this.FLazyWrite) this.Save();

     this.OpenKey(TempKey, false);

     return true;

    }

   /**
    * public
    *
    * returns nothing
    * newValue MCString
    */
    public void SetCurrentKey(string newValue)
    {
     if (this.FCurrentKey != newValue) this.OpenKey(newValue, true);
    }

   /**
    * public
    *
    * returns MCString
    */
    public string GetCurrentKey()
    {
     return this.FCurrentKey;
    }

   /**
    * public
    *
    * returns nothing
    * newValue MCString
    */
    public void SetComment(string newValue)
    {
     this.FComment = newValue;
    }

   /**
    * public
    *
    * returns MCString
    */
    public string GetComment()
    {
     return this.FComment;
    }

   /**
    * public
    *
    * returns MCBoolean
    */
    public bool Modified()
    {
     return this.FModified;
    }

   /**
    * public
    *
    * returns MCBoolean
    */
    public bool GetBinaryMode()
    {
    return this.FBinaryMode;
    }

   /**
    * public
    *
    * returns nothing
    * val MCBoolean
    */
    public void SetBinaryMode(bool val)
    {
     this.FBinaryMode = val;
    }

   /**
    * public
    *
    * returns nothing
    * newValue MCChar
    */
    public void SetDelimiter(char newValue)
    {
     if (this.FDelimiter != newValue) {
        this.FDelimiter = newValue;

        if (this.FCurEntry == this.FRoot)
           this.FCurrentKey = "" + this.FDelimiter;

        if (! this.FLazyWrite) this.Save();
    }

    }

   /**
    * public
    *
    * returns MCChar
    */
    public char GetDelimiter()
    {
     return FDelimiter;
    }

   /**
    * public
    *
    * returns nothing
    * newValue MCChar
    */
    public void SetDivChar(char newValue)
    {
     this.FDivChar = newValue;
    }

   /**
    * public
    *
    * returns MCChar
    */
    public char GetDivChar()
    {
     return this.FDivChar;
    }

   /**
    * public
    *
    * returns nothing
    * newValue MCBoolean
    */
    public void SetLazyWrite(bool newValue)
    {
     if (this.FLazyWrite != newValue) this.FLazyWrite = newValue;
    }

   /**
    * public
    *
    * returns MCBoolean
    */
    public bool GetLazyWrite()
    {
     return this.FLazyWrite;
    }

    /**
     * public 
     *
     * returns nothing
     * newValue MCString
     */
    public void SetPath(string newValue)
    {

      if (((this.FPath != "")
          && (newValue != "")
          && (this.FPath != newValue))
           || (newValue != ""))
            this.FPath = newValue;
    }

   /**
    * public
    *
    * returns MCString
    */
    public string GetPath()
    {
     return this.FPath;
    }

   /**
    * public
    *
    * returns nothing
    * newValue MCBoolean
    */
    public void SetSimple(bool newValue)
    {
     if (this.FSimple != newValue) {

        string TempPath = this.FPath;

        this.FPath = System.IO.Path.GetTempFileName();
        this.Save();

        this.FSimple = newValue;

        if (this.FSimple) {
          char TempCharacter = this.FDelimiter;
          this.FDelimiter = (char)0x0;
          this.Load();
          this.FDelimiter = TempCharacter;
        } else this.Load();

        if (System.IO.File.Exists(this.FPath) == true) System.IO.File.Delete(this.FPath);

        this.FPath = TempPath;
     }

    }

   /**
    * public
    *
    * returns nothing
    * F MCDataStream
    * KeyName MCString
    */
    public void LoadKeyFromStream(BinaryReader F, string KeyName)
    {
     ArrayList memo = new ArrayList();

     if (this.FBinaryMode) {
        this.IntLoadBinKey(F, KeyName);
        return;
     }

     this.LoadListFromStream(memo, F);
     this.IntLoadKey(memo, 0, KeyName);
    }

   /**
    * public
    *
    * returns nothing
    * F MCDataStream
    * KeyName MCString
    */
    public void SaveKeyToStream(BinaryWriter F, string KeyName)
    {
    string S = this.FCurrentKey;

    try {

        if (this.OpenKey(KeyName, false))
        {
      if (this.FBinaryMode) 
           this.IntSaveBinKey(F, this.FCurEntry.ValueName, this.FCurEntry);
      else this.IntSaveKey(F, this.FCurEntry.ValueName, this.FCurEntry);

        }

    } finally {
        this.OpenKey(S, false);
    }
    }

   /**
    * public
    *
    * returns MCBoolean
    */
    public bool GetSimple()
    {
     return this.FSimple;
    }

    /**
     * public
     *
     * returns nothing
     */
    public void BeforeLoad()
    {
    }

    /**
     * public
     *
     * returns nothing
     */
    public void AfterSave()
    {
    }

    /**
     * public
     *
     * returns nothing
     */
    public void BeforeSave()
    {
    }

    /**
     * public
     *
     * returns nothing
     */
    public void AfterLoad()
    {
    }

    /// <summary>
    /// Clamped Substring: a start past the end gives "", and a length past the end is cut short, so
    /// ("abc", 1, 5) gives "bc".
    /// </summary>
    public static string Substring(String s, int f, int n) {
      if (f >= s.Length) return "";
      if ((f + n) >= s.Length) n = s.Length - f;

      return s.Substring(f,n);
    }

  }

} 
