/*
 * Sends file, record, list, subroutine, transaction and script requests over a connCommunication
 * channel and turns the replies into strings, booleans or connTransStatus objects. Each operation
 * builds a request from an MSG_ prefix constant and its arguments, usually joined by
 * connConstants.RM. It passes the request through escribe_salida, reads the reply's code with
 * saca_orden and, on success, the payload with saca_resultado. Failures mostly come back as small
 * string codes: "-1" for not found or refused, "-2" for locked, "-3" for other replies or no
 * reply. Two fixed-size caches, each a pair of parallel name and content arrays, keep script and
 * page bodies for the life of the instance.
 */
using System;
using System.Net.Sockets;
namespace CaldeVel
{
    internal class connFileManager
    {
        /// <summary>
        /// Channel that carries every request; callers treat a null reply from it as no answer.
        /// </summary>
        private connCommunication Canal;
        /// <summary>
        /// Slot count of each cache; the four arrays below are sized by it, and the lookups scan up
        /// to that many slots.
        /// </summary>
        private const int MAX_CACHE = 256;
        /// <summary>
        /// Script cache: Nombres[k] holds a script name and Datos[k] its body. "N" marks a free
        /// slot, and slots fill from index 0 upward.
        /// </summary>
        private string[]    Nombres=new string[MAX_CACHE];
        private string[]    Datos =new string[MAX_CACHE];
        /// <summary>
        /// Page cache laid out like the script cache: Nom_Paginas holds names and Paginas holds
        /// bodies.
        /// </summary>
        private string[]    Nom_Paginas =new string[MAX_CACHE];
        private string[]    Paginas=new string[MAX_CACHE];
        /// <summary>
        /// When false, lookups still return entries already cached, but nothing new is stored.
        /// </summary>
        private bool        CACHE=true;
        /// <summary>
        /// Cleared at the start of each subrutina call.
        /// </summary>
        private string m_SubroutineMessage;

        private connFunctions Func;
        /// <summary>
        /// Isolation level codes accepted by BeginTrans, 0 to 4; the parameterless BeginTrans uses
        /// m_Trans_ReadCommited (2).
        /// </summary>
        private int     m_Trans_NoIsolation = 0;
        private int     m_Trans_ReadUncommited = 1;
        private int     m_Trans_ReadCommited = 2;
        private int     m_Trans_RepeatableRead = 3;
        private int     m_Trans_Serializable = 4;
        internal  connFileManager(connCommunication Canal) {
            this.Canal=Canal;
            Func= new connFunctions();
            // Initialize Cache
            for (int i=0;i<MAX_CACHE;i++){
                Nombres[i]="N";
                Datos[i]="N";
                Nom_Paginas[i]="N";
                Paginas[i]="N";
            }

        }
 
        internal void setCache(bool cache) {
            CACHE=cache;
        }

        /// <summary>
        /// Returns "-1" when the server answers MSG_NOK or no reply arrives; otherwise returns
        /// handle, RM, header ID, SEG and descriptor in one string.
        /// </summary>
        internal string OpenFile(string Name) {
            // Returns -1 if it's can't be open
            string fichero;
            string result="";
            string Orden= connInternalConstants.MSG_OPENFILE+Name;
            if ((fichero=escribe_salida(Orden))!=null){
                result=saca_orden(fichero);
                if (result.CompareTo(connInternalConstants.MSG_NOK)==0) {
                    fichero="-1";
                    return fichero;
                }
                // Non decorated
                string[] d = fichero.Split((char)(129));
                // 1 decorated
                string idHeader=Func.field(fichero,connConstants.RM,2);
                fichero=Func.field(fichero,connConstants.RM,1);
                fichero=Func.field(fichero,"¡",1);
                fichero=Func.field(fichero,"!",3);
                fichero=Func.field(fichero,"F",2);
                // get the header ID and JOIN all remainings
                //exclude the header
                string Desciptor = string.Join(connConstants.RM,d,2,(d.Length-2));
                fichero=fichero+connConstants.RM+idHeader+connConstants.SEG+Desciptor;
                return fichero;
            }
            return "-1";
        }

        /// <summary>
        /// True only when the server replies MSG_OK; any other code, or no reply, gives false.
        /// </summary>
        internal bool CloseFile(string Handle) {
            string fichero="";
            string Orden=connInternalConstants.MSG_CLOSE+Handle;
            string result="";
            if ((fichero = escribe_salida(Orden))!=null) {
                result=saca_orden(fichero);
                if (result.CompareTo(connInternalConstants.MSG_OK)!=0) return false;
                return true;
            }
            return false;
        }

        /// <summary>
        /// Locking read. Returns "-2" if the record is locked, "-1" if it does not exist, the
        /// record payload on MSG_RECORD, and "-3" for any other code or no reply.
        /// </summary>
        internal string readu(string Handle,string ID) {
            string fichero="";
            string result="";

            string Orden=connInternalConstants.MSG_READU+Handle+connConstants.RM+ID;
            if ((fichero=escribe_salida(Orden))!=null) {
                result=saca_orden(fichero);
                if (result.CompareTo(connInternalConstants.MSG_LOCKED)==0) return "-2";
                if (result.CompareTo(connInternalConstants.MSG_NOEXISTE)==0) return "-1";
                if (result.CompareTo(connInternalConstants.MSG_RECORD)==0) {
                    fichero=saca_resultado(fichero);
                    return fichero;

                }
            }
            return "-3";

        }

        /// <summary>
        /// Same return codes as readu, sent with MSG_READ instead of MSG_READU.
        /// </summary>
        internal string read(string Handle,string ID) {
            string fichero="";
            string result="";
            string Orden=connInternalConstants.MSG_READ+Handle+connConstants.RM+ID;
            if ((fichero=escribe_salida(Orden))!=null) {
                result=saca_orden(fichero);
                if (result.CompareTo(connInternalConstants.MSG_NOEXISTE)==0) return "-1";
                if (result.CompareTo(connInternalConstants.MSG_LOCKED)==0) return "-2";
                if (result.CompareTo(connInternalConstants.MSG_RECORD)==0) {
                    fichero=saca_resultado(fichero);
                    return fichero;

                }
            }
            return "-3";

        }

        /// <summary>
        /// Sends Handle and ID. Returns "-1" on a non-OK reply and "" otherwise, including when no
        /// reply came back.
        /// </summary>
        internal string release(string Handle,string ID){
            string fichero="";
            string result="";
            string Orden=connInternalConstants.MSG_RELEASE+Handle+connConstants.RM+ID;
            if ((fichero=escribe_salida(Orden))!=null) {
                result=saca_orden(fichero);
                if (result.CompareTo(connInternalConstants.MSG_OK)!=0) return "-1";
            }
            return "";
        }

        /// <summary>
        /// Overload without an ID: the message ends right after Handle and RM.
        /// </summary>
        internal string release(string Handle){
            string fichero="";
            string result="";
            string Orden=connInternalConstants.MSG_RELEASE+Handle+connConstants.RM;
            if ((fichero=escribe_salida(Orden))!=null) {
                result=saca_orden(fichero);
                if (result.CompareTo(connInternalConstants.MSG_OK)!=0) return "-1";
            }
            return "";
        }

        /// <summary>
        /// Same reply rules as release, sent with MSG_CLEARFILE.
        /// </summary>
        internal string clearfile(string Handle){
            string fichero="";
            string result="";
            string Orden=connInternalConstants.MSG_CLEARFILE+Handle+connConstants.RM;
            if ((fichero=escribe_salida(Orden))!=null) {
                result=saca_orden(fichero);
                if (result.CompareTo(connInternalConstants.MSG_OK)!=0) return "-1";
            }
            return "";
        }

        /// <summary>
        /// Trims trailing empty values from Registro before sending. Returns "-2" when locked, "-1"
        /// on any other non-OK code, and "" on OK or when no reply arrives.
        /// </summary>
        internal string write(string Handle,string ID,string Registro) {
            string fichero="";
            string result="";

            Registro=AdjustValues(Registro);

            string Orden=connInternalConstants.MSG_GRABAR+Handle+connConstants.RM+ID+connConstants.RM+Registro;
            if ((fichero=escribe_salida(Orden))!=null) {
                result=saca_orden(fichero);
                if (result.CompareTo(connInternalConstants.MSG_LOCKED)==0) return "-2";
                if (result.CompareTo(connInternalConstants.MSG_OK)!=0) return "-1";
            }
            return "";
        }
        /// <summary>
        /// Value separator that AdjustValues splits outgoing records on.
        /// </summary>
        private char[] v_Separator={'þ'};

        /// <summary>
        /// Splits on 'þ', drops trailing empty values and rejoins with connConstants.AM. Example:
        /// "aþbþþ" splits into a, b, "", ""; the scan stops at index 1, and the result is
        /// "a"+AM+"b". A record made only of separators leaves trobat at -1 and gives an empty
        /// string.
        /// </summary>
        private string AdjustValues(string valores) {
           
            string[] d = valores.Split(v_Separator);
            int i=d.Length-1;
            int trobat=0;
            // Walks back from the last element to the last non-empty one; if none is found, trobat
            // ends at -1.
            for (trobat=i ; trobat >= 0 ; trobat-- ) {
                if (d[trobat].Length>0) {break; }
            }
            i=trobat;
            // A count of i+1 keeps elements 0 through i; with i = -1 the count is 0.
            return string.Join(connConstants.AM,d,0,(i+1));
        }
        
        /// <summary>
        /// Same return codes as write, sent with MSG_BORRARREG and no record body.
        /// </summary>
        internal string delete(string Handle,string ID) {
            string fichero="";
            string result="";
            string Orden=connInternalConstants.MSG_BORRARREG+Handle+connConstants.RM+ID;
            if ((fichero=escribe_salida(Orden))!=null) {
                result=saca_orden(fichero);
                if (result.CompareTo(connInternalConstants.MSG_LOCKED)==0) return "-2";
                if (result.CompareTo(connInternalConstants.MSG_OK)!=0) return "-1";
            }
            return "";
        }

        /// <summary>
        /// Same trimming and return codes as write, sent with MSG_GRABARU.
        /// </summary>
        internal string writeu(string Handle,string ID,string Registro) {
            string fichero="";
            string result="";
            Registro=AdjustValues(Registro);

            string Orden=connInternalConstants.MSG_GRABARU+Handle+connConstants.RM+ID+connConstants.RM+Registro;
            if ((fichero=escribe_salida(Orden))!=null) {
                result=saca_orden(fichero);
                if (result.CompareTo(connInternalConstants.MSG_LOCKED)==0) return "-2";
                if (result.CompareTo(connInternalConstants.MSG_OK)!=0) return "-1";
                return "";
            }
            return "";
        }

        /// <summary>
        /// Appends a space and ItId to the sentence, then sends it with Campo. Returns the payload
        /// on OK, otherwise "-1".
        /// </summary>
        internal string createlist(string Sentencia,string ItId,string Campo) {
            string fichero="";
            string result="";
            Sentencia=Sentencia+" "+ItId;
            string Orden=connInternalConstants.MSG_CREALISTA+Sentencia+connConstants.RM+Campo;
            if ((fichero=escribe_salida(Orden))!=null) {
                result=saca_orden(fichero);
                if (result.CompareTo(connInternalConstants.MSG_OK)!=0) return "-1";
                fichero=saca_resultado(fichero);
                return fichero;
            }
            return "-1";
        }

        /// <summary>
        /// The list number goes before the sentence in the message. Returns the payload on OK and
        /// "-1" otherwise.
        /// </summary>
        internal string execute(string Sentencia,string Num_Lista) {
            string fichero="";
            string result="";
            string Orden=connInternalConstants.MSG_EXECUTE+Num_Lista+connConstants.RM+Sentencia;
            if ((fichero=escribe_salida(Orden))!=null) {
                result=saca_orden(fichero);
                if (result.CompareTo(connInternalConstants.MSG_OK)!=0) return "-1";
                fichero=saca_resultado(fichero);
                return fichero;
            }
            return "-1";
        }
        
        /// <summary>
        /// True only on an OK reply; the payload is extracted but discarded.
        /// </summary>
        internal bool Logto(string NombreCuenta) {
            string fichero="";
            string result="";
            string Orden=connInternalConstants.MSG_LOGTO+NombreCuenta;
            if ((fichero=escribe_salida(Orden))!=null) {
                result=saca_orden(fichero);
                if (result.CompareTo(connInternalConstants.MSG_OK)!=0) return false;
                fichero=saca_resultado(fichero);
                return true;
            }
            return false;
        }


        /// <summary>
        /// Returns the payload on OK and "-1" on any other code. When no reply arrives, it stores
        /// the null reply in m_SubroutineMessage and throws.
        /// </summary>
        internal string subrutina(string Subrutina,string Parametros) {
            string fichero="";
            string result="";
            m_SubroutineMessage="";

            string Orden=connInternalConstants.MSG_SUBRUTINA+Subrutina+connConstants.RM+Parametros;
            fichero = escribe_salida(Orden);
            if (fichero!=null) {
                result=saca_orden(fichero);
                
                if (result.CompareTo(connInternalConstants.MSG_OK)!=0) {return "-1";}
                fichero=saca_resultado(fichero);
                return fichero;
            }
            m_SubroutineMessage=fichero;
            throw new Exception(fichero);
        }

        /// <summary>
        /// Array form. It rejects more than 20 parameters or a null or empty name, joins the
        /// parameters with PARAM_SEPARATOR and splits the payload back on it. Unlike the string
        /// form, a non-OK reply throws with the raw reply as the message.
        /// </summary>
        internal string[] subrutina(string name, string[] param) {
            if(param.Length > 20) {
                throw new Exception("Maximum parameter allowed are 20");
            }
            if(name == null || name.Length == 0) {
                throw new Exception("The name of the subrutine is invalid or null");
            }
            string result = "";
            string[] returnArray = null;
            m_SubroutineMessage="";
            //Formating message
            for(int i=0; i<param.Length; i++) {
                // Null entries are replaced in the caller's own array. Example: {"a", null, "c"}
                // is sent as a, empty, c joined by PARAM_SEPARATOR, and param[1] is left as "".
                if(param[i] == null) {
                    param[i] = string.Empty;
                }
                result += param[i];
                // The separator goes only between parameters, never after the last one.
                if(i < (param.Length-1)) {
                    result += connInternalConstants.PARAM_SEPARATOR;
                }
            }

            string Orden=connInternalConstants.MSG_SUBRUTINA_WITH_PARAMS+name+connConstants.RM+result;
            string returnData = escribe_salida(Orden);
            if (returnData!=null) {
                string returnCode=saca_orden(returnData);
                
                if (returnCode.CompareTo(connInternalConstants.MSG_OK)!=0) { 
                    throw new Exception(returnData); 
                }
                returnData=saca_resultado(returnData);
            }else {
                throw new Exception("The value returned from the server is null");
            }
            
            // Splits the result of the routine (uvSubrutinas) identified by the parameter separator defined in the connInternalConstants class
            returnArray = returnData.Split((connInternalConstants.PARAM_SEPARATOR).ToCharArray());

            return returnArray;
        }


        /// <summary>
        /// Levels outside 0 to 4 throw before anything is sent; the level travels after an AM
        /// separator.
        /// </summary>
        internal connTransStatus BeginTrans(int IsolationLevel) {
            if ((IsolationLevel <0) || (IsolationLevel >4)) throw new InvalidOperationException("The Isolation Level must be between 0 and 4");
            string result=escribe_salida(connInternalConstants.MSG_BEGIN_TRANS+connConstants.AM+IsolationLevel.ToString());
            string ord=saca_orden(result);
            return GetStatus(ord,result);
        }

        /// <summary>
        /// On an OK code, it reads payload fields through Func.extract: 1 is the isolation level, 2
        /// the success flag ("0" means success), 3 the transaction ID and 4 the transaction level.
        /// Any other code yields a status with success false and every number left at 0.
        /// </summary>
        private connTransStatus GetStatus(string Orden,string Result) {
            connTransStatus Trans_Status= new connTransStatus();
            if (Orden.CompareTo(connInternalConstants.MSG_OK)==0){
                Result=saca_resultado(Result);
                Trans_Status.SetTransactionSuccess(Func.extract(Result,2).Equals("0"));
                int TransId=0;
                int TransLevel=0;
                int IsolationValue=0;
                // Parses run in the order ID, level, isolation, and the first failure leaves that
                // value and all later ones at 0. Example: if field 3 is not a number, all three
                // stay 0; if only field 1 fails, the ID and level are kept.
                try{
                    TransId= (int) Int32.Parse(Func.extract(Result,3));
                    TransLevel=(int) Int32.Parse(Func.extract(Result,4));
                    IsolationValue= (int)Int32.Parse(Func.extract(Result,1));
                }catch(Exception){
                }
                Trans_Status.SetIsolationLevel(IsolationValue);
                Trans_Status.SetTransactionId(TransId);
                Trans_Status.SetTransactionLevel(TransLevel);
                return Trans_Status;
            }
            Trans_Status.SetTransactionSuccess(false);
            return Trans_Status;

        }
        
        /// <summary>
        /// Defaults to level 2, held in m_Trans_ReadCommited.
        /// </summary>
        public connTransStatus BeginTrans() {
            return BeginTrans(m_Trans_ReadCommited);
        }

        /// <summary>
        /// True only when the reply code equals MSG_OK.
        /// </summary>
        internal bool Commit() {
            string result=escribe_salida(connInternalConstants.MSG_COMMIT);
            string ord=saca_orden(result);
            return ord.Equals(connInternalConstants.MSG_OK);
        }

        /// <summary>
        /// Same rule as Commit, sent with MSG_ROLLBACK.
        /// </summary>
        internal bool RollBack() {
            string result=escribe_salida(connInternalConstants.MSG_ROLLBACK);
            string ord=saca_orden(result);
            return ord.Equals(connInternalConstants.MSG_OK);
        }

        

        /// <summary>
        /// Sends the object name and parameters; returns the payload on OK and "-1" otherwise.
        /// </summary>
        internal string objeto(string Nombre_Objeto,string Parametros) {
            string result="";
            string ord="";
            string Orden=connInternalConstants.MSG_OBJETO+Nombre_Objeto+connConstants.RM+Parametros;
            if ((result=escribe_salida(Orden))!=null) {
                ord=saca_orden(result);
                if (ord.CompareTo(connInternalConstants.MSG_OK)!=0) return "-1";
                result=saca_resultado(result);
                return result;

            }
            return "-1";

        }

        /// <summary>
        /// Sends Handle and Num_Lista. Returns the payload on MSG_RECORD, "-1" on MSG_NOEXISTE or
        /// MSG_NOK, and "-3" for other codes or no reply.
        /// </summary>
        internal string readnext(string Handle,string Num_Lista) {
            string fichero="";
            string result="";
            
            string Orden=connInternalConstants.MSG_READNEXT+Handle+connConstants.RM+Num_Lista;
            if ((fichero=escribe_salida(Orden))!=null) {
                result=saca_orden(fichero);
                if (result.CompareTo(connInternalConstants.MSG_NOEXISTE)==0) return "-1";
                if (result.CompareTo(connInternalConstants.MSG_NOK)==0) return "-1";
                if (result.CompareTo(connInternalConstants.MSG_RECORD)==0) {
                    fichero=saca_resultado(fichero);
                    return fichero;
                }
            }
            return "-3";
        }

        /// <summary>
        /// True only on an OK reply.
        /// </summary>
        internal bool clearselect(string Num_Lista) {
            string fichero="";
            string result="";
            
            string Orden=connInternalConstants.MSG_CLEARSELECT+Num_Lista;
            if ((fichero=escribe_salida(Orden))!=null) {
                result=saca_orden(fichero);
                if (result.CompareTo(connInternalConstants.MSG_OK)==0) return true;
            }
            return false;
        }

        /// <summary>
        /// The message order is Handle, Param, Diccionario, Valor, which differs from the parameter
        /// order. Returns true only on OK.
        /// </summary>
        internal bool setindex(string Handle,string Diccionario,string Param,string Valor) {
            string fichero="";
            string result="";

            string Orden=connInternalConstants.MSG_SETINDEX+Handle+connConstants.RM+Param+connConstants.RM+Diccionario+connConstants.RM+Valor;
            if ((fichero=escribe_salida(Orden))!=null) {
                result=saca_orden(fichero);
                if (result.CompareTo(connInternalConstants.MSG_OK)==0) return true;
            }
            return false;
        }


        /// <summary>
        /// Returns the payload on MSG_RECORD, "-1" on MSG_NOEXISTE, and "-3" for anything else.
        /// </summary>
        internal string readfwd(string Handle) {
            string fichero="";
            string result="";
            
            string Orden=connInternalConstants.MSG_READFWD+Handle;
            if ((fichero=escribe_salida(Orden))!=null) {
                result=saca_orden(fichero);
                if (result.CompareTo(connInternalConstants.MSG_RECORD)==0) {
                    fichero=saca_resultado(fichero);
                    return fichero;
                }
                if (result.CompareTo(connInternalConstants.MSG_NOEXISTE)==0) {
                    fichero="-1";
                    return fichero;
                }

            }
            return "-3";
        }

        /// <summary>
        /// Codes differ from readfwd: "-2" means locked, "-3" means not found, and "-1" covers
        /// other codes or no reply.
        /// </summary>
        internal string readfwdu(string Handle) {
            string fichero="";
            string result="";
            
            string Orden=connInternalConstants.MSG_READFWDU+Handle;
            if ((fichero=escribe_salida(Orden))!=null) {
                result=saca_orden(fichero);
                if (result.CompareTo(connInternalConstants.MSG_RECORD)==0){
                    fichero=saca_resultado(fichero);
                    return fichero;
                }
                if (result.CompareTo(connInternalConstants.MSG_LOCKED)==0) {
                    fichero="-2";
                    return fichero;
                }

                if (result.CompareTo(connInternalConstants.MSG_NOEXISTE)==0) {
                    fichero="-3";
                    return fichero;
                }
            }
            return "-1";
        }

        /// <summary>
        /// Same return codes as readfwd, sent with MSG_READBCK.
        /// </summary>
        internal string readbck(string Handle) {
            string fichero="";
            string result="";
            
            string Orden=connInternalConstants.MSG_READBCK+Handle;
            if ((fichero=escribe_salida(Orden))!=null) {
                result=saca_orden(fichero);
                if (result.CompareTo(connInternalConstants.MSG_RECORD)==0) {
                    fichero=saca_resultado(fichero);
                    return fichero;
                }
                if (result.CompareTo(connInternalConstants.MSG_NOEXISTE)==0) {
                    fichero="-1";
                    return fichero;
                }
            }
            return "-3";
        }

    
        /// <summary>
        /// Returns "-2" when locked, "-1" when not found, and "-3" for other codes or no reply.
        /// </summary>
        internal string readbcku(string Handle) {
            string fichero="";
            string result="";
            
            string Orden=connInternalConstants.MSG_READBCKU+Handle;
            if ((fichero=escribe_salida(Orden))!=null) {
                result=saca_orden(fichero);
                if (result.CompareTo(connInternalConstants.MSG_RECORD)==0) {
                    fichero=saca_resultado(fichero);
                    return fichero;
                }
                if (result.CompareTo(connInternalConstants.MSG_LOCKED)==0) {
                    fichero="-2";
                    return fichero;
                }

                if (result.CompareTo(connInternalConstants.MSG_NOEXISTE)==0) {
                    fichero="-1";
                    return fichero;
                }
            }
            return "-3";
        }


        /// <summary>
        /// Returns "-1" only on MSG_NOK; any other code returns the payload, and no reply gives
        /// "-3".
        /// </summary>
        internal string Indexes(string Handle,string Name) {
            string fichero="";
            string result="";
            string Orden=connInternalConstants.MSG_INDICES+Handle+connConstants.RM+Name;
            if ((fichero=escribe_salida(Orden))!=null) {
                result=saca_orden(fichero);
                if (result.CompareTo(connInternalConstants.MSG_NOK)==0) return "-1";

                return saca_resultado(fichero);
            }
            return "-3";

        }

        /// <summary>
        /// Looks the name up in the script cache before asking the server. The scan stops at the
        /// first "N" slot and remembers it in i; because slots fill in order, no filled entry lies
        /// past it. On a miss, an OK reply's payload is returned and, when CACHE is on, stored in
        /// slot i. Failures return "-1" and are not cached. When every slot is full, i stays 0 and
        /// a new entry overwrites slot 0.
        /// </summary>
        private string leer_script(string Nombre_Script) {
            // Busca en la caché
            string Buffer_Res="";
            string resultado="";
            int k=0;
            int i=0;
            string Nombre_Script_Cache="";
            int Max_Cache=Nombres.Length;
            for (k=0;k<Max_Cache;k++) {
                Nombre_Script_Cache=Nombres[k];
                if (Nombre_Script_Cache.CompareTo("N")==0) {
                    i=k;
                    // Setting k to Max_Cache ends the loop after this pass.
                    k=Max_Cache;
                }else {
                    if (Nombres[k].CompareTo(Nombre_Script)==0) {
                        // Ya estaba en la cache
                        Buffer_Res=Datos[k];
                        return Buffer_Res;
                    }
                }
            }


            string Orden=connInternalConstants.MSG_SCRIPT+Nombre_Script;
            if ((Buffer_Res=escribe_salida(Orden))!=null) {
                resultado=saca_orden(Buffer_Res);
                if (resultado.CompareTo(connInternalConstants.MSG_OK)!=0) return "-1";
                Buffer_Res=saca_resultado(Buffer_Res);
                if (CACHE){
                    Nombres[i]=Nombre_Script;
                    Datos[i]=Buffer_Res;
                }
                return Buffer_Res;
            }
            return "-1";
        }

        /// <summary>
        /// Same lookup-then-fetch scheme as leer_script, over the page cache arrays and sent with
        /// MSG_PAGINA.
        /// </summary>
        private string leer_pagina(string Nombre_Pagina) {
            // Busca en la caché
            string Buffer_Res="";
            string resultado="";
            int k=0;
            int i=0;
            string Nombre_Pagina_Cache="";
            int Max_Cache=Nom_Paginas.Length;
            for (k=0;k<Max_Cache;k++) {
                Nombre_Pagina_Cache=Nom_Paginas[k];
                if (Nombre_Pagina_Cache.CompareTo("N")==0) {
                    i=k;
                    k=Max_Cache;
                }else { 
                    if (Nombre_Pagina_Cache.CompareTo(Nombre_Pagina)==0) {
                        // Ya estaba en la cache
                        Buffer_Res=Paginas[k];
                        return Buffer_Res;
                    }
                }
            }


            string Orden=connInternalConstants.MSG_PAGINA+Nombre_Pagina;
            if ((Buffer_Res=escribe_salida(Orden))!=null) {
                resultado=saca_orden(Buffer_Res);
                
                if (resultado.CompareTo(connInternalConstants.MSG_OK)!=0) return "-1";
                Buffer_Res=saca_resultado(Buffer_Res);
                if (CACHE){
                    Nom_Paginas[i]=Nombre_Pagina;
                    Paginas[i]=Buffer_Res;
                }
                return Buffer_Res;
            }
            return "-1";
        }


        /// <summary>
        /// Always returns true without using texto.
        /// </summary>
        private bool Consola(string texto) {
            return true;
            
        }
        //Funcion que enviar y recibir datos.
        //envia los datos que se le pasa por parametro
        private string escribe_salida(string buffer) {
            // Every request in this class goes through here.
            return Canal.escribe_salida(buffer);
        }
        private string saca_orden(string Buffer) {
            // Extracts the reply's status code, which callers compare with the MSG_ constants.
            return Func.saca_orden(Buffer);
        }
        private string saca_resultado(string Buffer) {
            // Extracts the payload part that callers return on success.
            return Func.saca_resultado(Buffer);
        }
    }
}
