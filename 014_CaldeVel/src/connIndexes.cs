/*
 * Loads metadata for a file's secondary indexes. For each entry of the Indexados list it asks
 * connFileManager.Indexes for that index's description and stores its name, key type, built and
 * automatic flags, an Amc number for key type "D", and a Multi value in parallel arrays indexed
 * from zero.
 */
using System;

namespace CaldeVel
{
	#region "connIndexes"
	/// <summary>
	/// Manager of secundary indexes
	/// </summary>
	/// <devdoc>
	/// Make us know if indexes have been built, if they are manually or automatically updated,
	/// number of indexes and also class to manage the building and update of indexes
	/// </devdoc>
	internal class connIndexes
	{
		private string[] Nombre_Indice= null;
		private string[] Tipo_Clave=null;
		private bool[] Construir = null;
		private bool[] Automatico = null;
		private int[] Amc = null;
		private string[] Fecha = null;
		private string[] Multi = null;

		private int NumeroIndices = 0;
		private bool NoIndices = true;

		private connFunctions funciones = new connFunctions();
		private connConstants constantes = new connConstants();

		internal connIndexes(connFileManager FuncFiles, string Handle, string Indexados)
		{
			// This local count shadows the field, which is assigned separately on each path below.
			int NumeroIndices = funciones.dcount(Indexados, connConstants.AM);
			if (NumeroIndices==0)
			{
				NoIndices = true;
				this.NumeroIndices = 0;
				return;
			}

			this.NumeroIndices = NumeroIndices;
			Nombre_Indice= new string[NumeroIndices];
			Tipo_Clave= new string[NumeroIndices];
			Construir = new bool[NumeroIndices];
			Automatico = new bool[NumeroIndices];
			Amc= new int[NumeroIndices];
			Fecha= new string[NumeroIndices];
			Multi= new string[NumeroIndices];


			for (int n = 1; n <= NumeroIndices; n++)
			{
				string Path = funciones.extract(Indexados,n);
				string Indice = FuncFiles.Indexes(Handle, Path);
				// On "-1" the constructor stops early: NumeroIndices keeps the full count, later
				// array slots stay unset, and NoIndices stays true.
				if (Indice == "-1")
					return;

				Nombre_Indice[n-1]= Path;
				Tipo_Clave[n-1] = funciones.extract(Indice,1,1);
				string Construido = funciones.extract(Indice,1,2);
				Construir[n-1]=false;
				if (Construido == "1")
					Construir[n-1]=true;

				Construido = funciones.extract(Indice,1,4);
				Automatico[n-1]=false;
				if (Construido == "1")
					Automatico[n-1]=true;

				if (Tipo_Clave[n-1].CompareTo("D")==0)
					Amc[n-1]= int.Parse(funciones.extract(Indice, 2));
				
				Multi[n-1] = funciones.extract(Indice, 6);
			}
			NoIndices=false;
		}

		internal void Consola(string Mensaje) {}
		internal string getIndexName(int i) { return Nombre_Indice[i]; }
		internal int getAmc(int i) { return Amc[i];	}
		internal int getNumberIndexes() { return NumeroIndices; }
		/// <summary>
		/// Returns the NoIndices flag: true when the list was empty or loading stopped early, false
		/// only after every entry was read.
		/// </summary>
		internal bool haveIndexes() { return NoIndices; }
	}
	#endregion

}
