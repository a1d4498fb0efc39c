using System;
using System.Windows.Forms;

namespace CaldeVel
{
	/// <summary>
	/// Summary description for connConstants.
	/// </summary>
	public sealed class connConstants
	{
		/// <summary>
		/// Class Constructor 
		/// </summary>
		public connConstants()
		{
		}

    /// <summary>
    /// Attribute Mark character
    /// </summary>
    public const char AMn = (char)254;//0xFE
    /// <summary>
    /// Value Mark character
    /// </summary>
    public const char VMn = (char)253;//0xfd
    /// <summary>
    /// SubValue Mark character 
    /// </summary>
    public const char SVMn = (char)252;//0xfc
    /// <summary>
    /// Record Mark character
    /// </summary>
    internal const char RMn = (char)129;//0x81
    /// <summary>
    /// Segment Mark character
    /// </summary>
    internal const char SEGn = (char)127;//0x7F
    
    /// <summary>
    /// Carriage Return characer
    /// </summary>
    public const char  CRn =(char)13;
    /// <value>
    /// Line Feed character
    /// </value>
    public const char LFn =(char)10;

    /// <value>Left justification for padleft, padright functions</value> 
    public const String kPad_Left ="L";
    /// <value>Right justification for padleft, padright functions</value>
    public const String kPad_Right ="R";

    /// <value>Caracter de atributo</value> 
    public static String AM;

    /// <value>Caracter de valor</value> 
    public static String VM;

    /// <value>Caracter de Subvalor</value> 
    public static String SVM;

    /// <value>Caracter de segmento</value> 
    internal static String SEG;

    /// <value>Caracter de registro</value> 
    internal static String RM;

    /// <value>Retorno de carro</value> 
    public static String CR;

    /// <value>Nueva linea</value> 
    public static String LF;

		/// <value>Dias del mes</value> 
		internal int[] Meses=new int[]{31,28,31,30,31,30,31,31,30,31,30,31};

    /// <summary>
    /// Builds one-character string forms of the mark characters once per process, before any
    /// instance or static member is used, so string-based splitting and comparison can use AM, VM,
    /// SVM and the rest.
    /// </summary>
    static connConstants() {
      char[] c=new char[1];
      c[0]=AMn;
      AM=new String(c);
      char[] d=new char[1];
      d[0]=VMn;
      VM=new String(d);
      char[] e=new char[1];
      e[0]=SVMn;
      SVM=new String(e);

      // char.ToString gives the same one-character string as the array form used above.
      char f=SEGn;        
      SEG=f.ToString();
      char g=RMn;        
      RM=g.ToString();
      char h=CRn;
      CR=h.ToString();
      LF=LFn.ToString();
    }      
	}
}
