using System;
using System.Collections;

namespace CaldeVel
{
	/// <summary>
	/// Summary description for connDynamicArray.
	/// </summary>
    public sealed class connDynamicArray: ICloneable
	{
		connFunctions fu=new	connFunctions();
		connConstants co=new connConstants();
		private bool childrens;
		private ArrayList Lista;
		private  String Delim;
		private connDynamicArray m_Parent;
		private int LocatePos;	

    /// <summary>
    /// Sort and Locate accept 1, -1 and 0; Locate throws on any other order value.
    /// </summary>
    public const int KAscending=1;
    public const int KDescending=-1;
    public const int kNoOrder=0;

		/// <summary>
		/// Class constructor for the connDynamicArray object
		/// </summary>
		public connDynamicArray()
		{
			// Lista holds either one raw string (a leaf value) or child connDynamicArray items;
			// childrens tells which form is present.
			Lista=new ArrayList();	
			childrens=false;
		}	
		
		/// <summary>
		/// This constructor creates a connDynamicArray object from a string containing a Pick Dynamic Array
		/// </summary>
		/// <param name="PickArray">A string containing a Pick Dynamic Array </param>
		public connDynamicArray(String PickArray) {
			Lista=new ArrayList();	
			// An empty string gives an array with no elements at all, not one empty attribute, so
			// Count is 0.
			if ( PickArray.Length == 0 ) {
				childrens=false;			
				return;			
			}
			this.build(PickArray);
		} 
	    
		/// <summary>
		/// Gets and sets the value for the connDynamicArray object
		/// </summary>
		public String Value {
			get {
		     if ( this.hasChildren() ) {
				  // A node with children rebuilds its text by joining each child's value with that
				  // child's delimiter.
				  return this.toPick(this);
		     } 
			  // A leaf with no stored string reads as "".
			  if (Count == 0) return "";
              String Valor=(String)this.Lista[0];
              return Valor;
		    } 
  
        set {
		    //Get Current Delimiter; one never set is the root's, the attribute mark
		      String Delimiter=this.get_Delimiter() ?? connConstants.AM;
            //Clear this item 
		      this.Clear();
		      // The node is reset to a single raw string before being split again by its own
		      // delimiter.
		      this.set_Childrens(false);
	         //add the new value
		      this.add(value);
		      // Splits the new text on the node's current delimiter; if the text has no delimiter
		      // the node stays a leaf.
		      this.build_Values(this,Delimiter);
       		//Once modified the item has to manage all his descendants
			  if ( this.hasChildren() ) {			
				  // Children sit one level deeper, so an attribute node's children are split by
				  // value marks and a value node's by subvalue marks. Any other delimiter,
				  // including null, leaves Delimiter unchanged.
				  if ( Delimiter.CompareTo(connConstants.AM) == 0 ) 
					 Delimiter=connConstants.VM;
             else if ( Delimiter.CompareTo(connConstants.VM) == 0 ) 
					 Delimiter=connConstants.SVM;							

				  //rebuild every child from current item
				  for ( int i=0; i<this.Count; i++ ) {
		     		connDynamicArray Item=this[i];
           	   Item.set_Delimiter(Delimiter);
              	this.build_Values(Item,Delimiter);
				      // Only value-level children are split again into subvalues; subvalue nodes
				      // have no further level.
				      if ( Item.hasChildren() && Delimiter.CompareTo(connConstants.VM) == 0 ) {
				        //Rebuild subivalues  
				        for ( int j=0; j<Item.Count; j++ ) {
             				connDynamicArray SVItem=Item[j];
		       				 SVItem.set_Delimiter(connConstants.SVM);
                  			 this.build_Values(SVItem,connConstants.SVM);	
		      			} //End For Subvalues	
					 }
				  } //End For Values	  
			  } //End has Children			       
		    }  	
		} //End Prop Value
  
		/// <summary>
		/// Gets the value of an element of connDynamicArray Object
		/// It can be used in a simple way
		/// connDynamicArray DynArray=new connDynamicArray(DynArrayStr);
		/// String Var=DynArray[1][1][1].Value;
		/// </summary>
		/// <param name="Index">The index for the element to get</param>
		/// <returns>The element at the index</returns>
		/// <exception cref="IndexOutOfRangeException"> If you try to get a value when the array is empty or
		/// the index is out of range</exception>
		public connDynamicArray this[int Index] {
		    get {
               // Indexing a leaf also throws here because a leaf's Count is 0 or its single
               // element is a string, not a child array.
               if ( Index>=Count || Index <0 ){
                  throw new IndexOutOfRangeException("connDynamicArray.get_Item: index out of bound");
               }
				  // Indexing index 0 of a leaf holding a raw string would fail this cast with
				  // InvalidCastException.
				  connDynamicArray retorno=(connDynamicArray)Lista[Index];				
				  return retorno;
            } 
	   }
  
		
		/// <summary>
		/// Gets rid of all connDynamicArray items from the current object
		/// </summary>
		public void Clear() { 
			Lista.Clear();
		} 
  	
		/// <summary>
		/// Tells if the item has descendents
		/// </summary>
		/// <returns>true/false</returns>
		public bool hasChildren() {
			return childrens;
		} 

		/// <summary>
		/// Adds a new item as text to the end of an instance of connDynamicArray. 
		/// </summary>
		/// <param name="Value">The value of the new Item.It's a string.</param>
		/// <returns>Returns the connDynamicArray item added</returns>
		public connDynamicArray Add(String Value) {
			// Appends after the last existing child.
			return Insert(Count,Value);
		} 

		/// <summary>
		/// Adds a new connDynamicArray as child to the end of an instance of connDynamicArray. 
		/// </summary>
		/// <param name="value">The connDynamicArray item is represented as string.</param>
		/// <returns>Returns the connDynamicArray item added</returns>
		public connDynamicArray Add(connDynamicArray value) {
			// Only the text of the argument is copied, so later changes to the argument do not
			// reach this array.
			return Add(value.Value);
		}

		/// <summary>
		/// Deletes an item at a specified position within the Dynamic Array.
		/// </summary>
		/// <param name="Index">Zero-based index.</param>
		/// <exception cref="IndexOutOfRangeException">Thrown when the array is empty or the index is out of range</exception>
		public void Remove(int Index) { 
         if ( Lista.Count == 0 ){
            throw new IndexOutOfRangeException("Remove: The array is empty");
         }

		   if ( Index>=Count || Index <0 ){
			   throw new IndexOutOfRangeException("get_Item: index out of bound");
		   }
		   Lista.RemoveAt(Index);
		   // With its last item gone the node is a leaf again.
		   if ( Lista.Count == 0 ) set_Childrens(false);
		} 

		/// <summary>
		/// Deletes/removes the last item within the Dynamic Array.
		/// </summary>
		/// <exception cref="IndexOutOfRangeException">Thrown when the array is empty </exception>
		public void Remove() {
         if ( Lista.Count == 0 ){
            throw new IndexOutOfRangeException("Remove: The array is empty");
         }
		   int last=Lista.Count-1;
		   this.Remove(last);
		} 

		/// <summary>
		/// Inserts an item as string at a specified position in the Dynamic Array. 
		/// </summary>
		/// <param name="Index"> Zero-based index. </param>
		/// <param name="Value">The value of the item as string</param>
		/// <returns>A connDynamicArray object just inserted</returns>
		/// <exception cref="IndexOutOfRangeException">Thrown when index is negative</exception>
		public connDynamicArray Insert(int Index,String Value) {
			// Children of a root always use attribute marks; deeper nodes use the level below
			// their own delimiter.
			String Delimiter="";
			if ( Index<0 ) {
				throw new IndexOutOfRangeException("get_Item: index out of bound");
			}
			connDynamicArray newDynArray=new connDynamicArray();
     		connDynamicArray parent=this.Parent;
			if ( parent == null ) 
				Delimiter=connConstants.AM;	
			else
				Delimiter=GetDelim();
			// The new node's Parent is set before its Value so its delimiter level is already
			// known when it splits the text.
			newDynArray.Parent=this;
			newDynArray.set_Delimiter(Delimiter);		
			newDynArray.Value=Value;		
         // Inserting past the end first pads with empty elements, so inserting at 3 into an array
         // of 1 adds empties at 1 and 2 before the new item.
         if ( Index>Count ) 
             this.fillEmpty(Index,Delimiter);

			this.Lista.Insert(Index,newDynArray);

			//Primero a~nado los elementos y si el elemento actual era string lo convierto a connDynamicArray
			if  ( Lista[0] is String ) {
				String AuxValue=(String)Lista[0];
				connDynamicArray oldDynArray=new connDynamicArray();
				oldDynArray.Parent=this;
				oldDynArray.set_Delimiter(Delimiter);
				oldDynArray.Value=AuxValue;
				Lista[0]=oldDynArray;
			}	
		
			// After any insert the node is treated as having children.
			set_Childrens(true);
			return newDynArray;
		}//End Insert  

     /// <summary>
     /// Defines the parent of this
     /// </summary>
     public connDynamicArray Parent { 
        get { 
           return m_Parent; 
        } 
        set {this.m_Parent=value; } 
     }

		/// <summary>
		/// Inserts a connDynamicArray item at a specified position in the Dynamic Array. 
		/// </summary>
		/// <param name="Index"> Zero-based index. </param>
		/// <param name="Value">The value of the item to insert. It's a connDynamicArray.</param>
		/// <returns>A connDynamicArray object just inserted</returns>
		/// <exception cref="IndexOutOfRangeException">Thrown when index is negative</exception>
		public connDynamicArray Insert(int Index,connDynamicArray Value) {	
			if ( Index<0 ) {
				throw new IndexOutOfRangeException("get_Item: index out of bound");
			}
			return Insert(Index,Value.Value);
		} 

      /// <summary>
      /// Counts the number of the connDynamicArray items.
      /// </summary>
      /// <returns>The number of the connDynamicArray items</returns>		
		public int Count {
				get { return Lista.Count; }
		} 

		/// <summary>
		/// Returns the array index of the given string. 
		/// The search is unordered and case sensitive.
		/// </summary>
		/// <param name="Value">The value to find.</param>
		/// <returns>The first index of the value found.</returns>
		/// <exception cref="IndexOutOfRangeException">Thrown when the array is empty </exception>
		public int IndexOf(String Value) {
		   // An empty array throws instead of returning -1.
		   if ( Lista.Count == 0 ) { 
			  throw new IndexOutOfRangeException("IndexOf: The array is empty");
		   }
			for ( int Ind=0;Ind<Lista.Count;Ind++) {	
				String Aux=(String)this[Ind].Value;	
				if ( Aux.CompareTo(Value) == 0 ) 
					return Ind;			
			}	
			return -1;
		} 

		/// <summary>
		///  Returns the position of the first element found with the value in the Dynamic Array starting from Index.  
		///   The search is ascending from "Index" position.
		/// </summary>
		/// <param name="Index">Zero-based index.The index must be in the range [0:Count-1]. It's the start of the search.</param>
		/// <param name="Value">The string value to find</param>
		/// <returns>The index where the string was found</returns>
		/// <exception cref="IndexOutOfRangeException">Thrown when the array is empty or the index is out of range</exception>
		public int LastIndexOf( int Index, String Value) {
		   if ( Lista.Count == 0 ) {
			  throw new IndexOutOfRangeException("LastIndexOf: The array is empty");
		   }
			if ( Index <  0 ) {
			   throw new IndexOutOfRangeException("LastIndexOf: index out of bound");
			}
			// Despite its name this searches forward from Index and returns the first match at or
			// after it, or -1.
			if ( Index>=Count || Index <0 ) {
			   throw new IndexOutOfRangeException("LastIndexOf: index out of bound");
			}
			for ( int i=Index; i<Lista.Count;i++) {	
				String Aux=(String)this[i].Value;	
				if ( Aux.CompareTo(Value) == 0 ) 
					return i;			
			}	
			return -1;
		} 

		/// <summary>
		/// Sorts the Dynamic Array 
		/// </summary>
		/// <param name="Order">1 Ascending, -1 Descending</param>
		/// <exception cref="IndexOutOfRangeException">Thrown when the array is empty </exception>
		public void Sort ( int Order ) {
           if ( Lista.Count == 0 ) 
			  throw new IndexOutOfRangeException("Sort: The array is empty");

	   	   //Sorting the values on the arraylist
		   Lista.Sort(0,Lista.Count,new connDynamicComparer());

		   if ( Order == KAscending ) 
				Lista.Reverse();
		} 

		/// <summary>
		/// Locates a string in the array. The order to locate is important, since
		/// it returns the corresponding position. I you want to locate in a associative array you should use the 
		/// IndexOf method
		/// </summary>
		/// <param name="Value">String exact item value</param>
		/// <param name="Order">ASC(1),DESC(-1) or NONE (0)</param>
		/// <returns>-1 if not found (LocatePosition propertie contains the last position)</returns>
		public int Locate(String Value, int Order) {
			// Locate leaves in LocatePos the position where Value would be inserted to keep the
			// given order; Order 0 sets it only when nothing is found.
			int i=0;
           if ( Lista.Count == 0 ) 
			  throw new IndexOutOfRangeException("Locate: The array is empty");

		   if ( Order == 0 ) {
			   int PosInd=this.IndexOf(Value);
			   if ( PosInd < 0 ) 
					this.LocatePos=this.Count;
			   return PosInd;
		   } 
		   if ( Order == 1 ) {
			   for ( i=0; i<this.Count; i++ ) {
				   String Item=this[i].Value;
				   int Pos=Item.CompareTo(Value);
				   // In ascending order the first element greater than Value is where it belongs,
				   // so the search stops there.
				   if ( Pos>0 ) {
					 this.LocatePos=i;
			   	 return -1;
				   }
				   if ( Pos == 0 ) {				
				   	this.LocatePos=i;
					 return i;
				   }
			   }      
			   // Value is greater than every element, so its position is the end, Count.
			   this.LocatePos=i;
			   return -1;
		   } //Fin for order =1

		   if ( Order == -1 ) {
			   for ( i=0; i<this.Count; i++ ) {
				   String Item=this[i].Value;
				   int Pos=Item.CompareTo(Value);
				   if ( Pos<0 ) {
					 this.LocatePos=i;
			   	 return -1;
				   }
				   if ( Pos == 0 ) {				
				   	this.LocatePos=i;
					 return i;
				   }
			   }      
			   // Value is smaller than every element, so its position is the end, Count.
			   this.LocatePos=i;
			   return -1;
		   } 
         throw new ArgumentException("The order to search is incorrect");
		} 

		/// <summary>
		/// Use this Propertie after Locate because it returns the proper position
		/// Otherwise it could return an uninitialized value
		/// </summary>
		public int LocatePosition {
			get { return this.LocatePos; }
		}

		/// <summary>
		/// Tells if the dynamic array is empty
		/// </summary>
		/// <returns>True of False</returns>
		public bool IsEmpty() {
			return this.Lista.Count==0;
		}

     /// <summary>
     /// It sets the delimiter when the item is the current item or only a item inside the array
     /// </summary>
     /// <param name="Delimiter">A string with the value of the delimiter</param>
     private void set_Delimiter(String Delimiter) {
		Delim=Delimiter;
     }

     /// <summary>
     /// It gets the delimiter when the item is the current item or only a item inside the array
     /// </summary>
     private String get_Delimiter() {
		return Delim;
	}

	/// <summary>
	/// Every child contributes its value followed by its own delimiter, and the final trailing
	/// delimiter is cut off. For children "a" and "b" with VM this gives "a" VM "b".
	/// </summary>
	private String toPick(connDynamicArray Item) {			
		String Dato="";
		String Delimiter="";
		// A leaf returns its own Value.
		if ( ! Item.hasChildren() ) return Item.Value;
			for ( int i=0; i< Item.Count; i++ ) {
				connDynamicArray Hijo=Item[i];
				String Valor="";
				if ( Hijo.hasChildren() ) {
					Valor=toPick(Hijo);
					Delimiter=Hijo.get_Delimiter();
				} else {
					Valor=Hijo.Value;				
					Delimiter=Hijo.get_Delimiter();
				}
				Dato+=Valor+Delimiter;			
			}
			// With no children at all Dato is empty and Substring(0, -1) throws.
			Dato=Dato.Substring(0,Dato.Length-1);
			return Dato;
	}
	     
     private void createChildren() {
       String Delimiter=this.GetDelim();
       connDynamicArray Hijo=new connDynamicArray();
       Hijo.set_Childrens(false);
       Hijo.set_Delimiter(Delimiter);
       Hijo.add(this.Value);

       this.set_Delimiter(Delimiter);

       this.Clear();
       this.Add(Hijo);
       set_Childrens(true);
     }

    /// <summary>
    /// constructs the dynamic array from a string that represents a pickdynamic array
    /// </summary>
    /// <param name="PickArray">String with a pick dynamic array with attribute, values and subvalues </param>
    private  void build(String PickArray) {
			// Each attribute starts as a leaf with an attribute mark, then is split into values
			// and each value into subvalues; only three levels are ever built.
			int NumAM=fu.dcount(PickArray,connConstants.AM);
			for ( int m=1; m<=NumAM; m++ ) {
				String Atributo=fu.extract(PickArray,m);
				connDynamicArray hijo=new connDynamicArray();
				hijo.add(Atributo);
				hijo.childrens=false;
				hijo.set_Delimiter(connConstants.AM);
				hijo.Parent=this;
				this.Lista.Add(hijo);
				// The root's own delimiter is set to the attribute mark only when there is at
				// least one attribute.
				set_Delimiter(connConstants.AM);
			}

			childrens=true;
			for ( int i=0; i<this.Lista.Count; i++ ) {
				connDynamicArray Item=this[i];
				build_Values(Item,connConstants.VM);
				if ( Item.hasChildren() ) {
					//Construyo los subvalores
					  for ( int j=0; j<Item.Count; j++ ) {
						  connDynamicArray SVItem=Item[j];						  
						  build_Values(SVItem,connConstants.SVM);	
					   }
				} //fin if has VM
			} //Fin for AMs

		} //Fin Build

     /// <summary>
     /// Build the subvalues of the array constructor
     /// </summary>
     /// <param name="Item">Dynamic item it corresponds to one attribute</param>
     /// <param name="Delimiter">Value or SubValue delimiter</param>
     private  void build_Values(connDynamicArray Item,String Delimiter) {
			String Vals=Item.Value;
			// Text with no occurrence of the delimiter is left as a single raw leaf.
			if ( Vals.IndexOf(Delimiter) >= 0 ) {			
				Item.Clear();
				Item.set_Delimiter(Delimiter);
				Item.set_Childrens(true);
				// Splitting "a" VM "b" VM "" gives three children, the last being empty;
				// consecutive marks keep empty elements so positions are preserved.
				int NumV=fu.dcount(Vals,Delimiter);
				for ( int v=1; v<=NumV; v++ ) {
					String Valor=fu.field(Vals,Delimiter,v);
					connDynamicArray hijo=new connDynamicArray();
					hijo.add(Valor);
					hijo.set_Delimiter(Delimiter);
					hijo.Parent=Item;
					Item.add(hijo);
				}									
			}
		}

     /// <summary>
     /// It sets children property of this
     /// </summary>
     /// <param name="value">whether or not it has children (true/false)</param>
    private void set_Childrens(bool value) {
		this.childrens=value;
	}  
 
     /// <summary>
     /// Add a child item to this
     /// </summary>
     /// <param name="value">The child item</param>
     private void add(connDynamicArray value) {
		Lista.Add(value);
	}

     /// <summary>
     /// Complete the items from the last item until Index with empty string and with the Delimiter
     /// of this
     /// </summary>
     /// <param name="Index">Index to complete</param>
     /// <param name="Delim">Delimiter (char)</param>
     private void fillEmpty(int Index, String Delim) {
       // Pads from the current end up to, but not including, Index; nothing happens when Index is
       // not past the end.
       for ( int i=Lista.Count; i<Index; i++ ) {
         connDynamicArray fillDA=new connDynamicArray();
         fillDA.set_Delimiter(Delim);
         fillDA.Parent=this;
         fillDA.Value="";	
         this.Lista.Add(fillDA); 
       }
     }
    
    /// <summary>
    /// Returns the delimiter for the children of this
    /// </summary>
    /// <returns></returns>
     private String GetDelim() {
        // A node whose delimiter was never set is treated as the root, so its children use
        // attribute marks.
        String retorno=this.get_Delimiter();
        if ( retorno == null) 
          return connConstants.AM;

        if ( retorno.CompareTo(connConstants.AM) == 0 ) 
          return connConstants.VM;
        
        if ( retorno.CompareTo(connConstants.VM) == 0 ) 
          return connConstants.SVM;

        // Subvalue level has no lower level, so children of a subvalue keep the subvalue mark.
        return retorno;
     }

     /// <summary>
     /// Sets the value for an item
     /// </summary>
     /// <param name="Value">Value to set for this</param>
     private void add(String Value) {
		  this.Lista.Add(Value);
	}

     /// <summary>
     /// To string method :) 
     /// </summary>
     /// <returns>this item as Pick Dynamic Array String</returns>
    public String ToString() {
		return this.toPick(this);
	}             

    /// <summary>
    /// Return true if this is equals to value
    /// </summary> 
    /// <param name="value">A value string</param>
    /// <returns>true or false</returns>
    public bool Equals(connDynamicArray value) {
       if ( value == null ) return false;
       // Equality compares the rebuilt text, so structure differences that produce the same text
       // count as equal.
       if ( this.toPick(this).CompareTo(this.toPick(value)) == 0 ) 
           return true;
       else
           return false;
    } 

    #region IClonable Members
    /// <summary>
    /// Clones this dynamic array
    /// </summary>
    /// <returns>A copy of the connDynamicArray </returns>
    public object Clone() {
       // A clone is rebuilt from text, so its parent link is not copied and the copy is always
       // structured as a root with attribute marks.
       String Copy = string.Copy(this.toPick(this));
       return new connDynamicArray(Copy);     
    }
    #endregion
	} //Fin class
}
