using System;
using Renlarex.OfficeLine.Shared;
using Renlarex.Core.Data;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.RealTimeData.Helpers
{
	/// <summary>
	/// Basisklasse zum Verpacken/Auspacken von Proxy-Objekten für die Schnittstelle an die "aOLVerfuegbarkeit.dll"
	/// Die Code-Erzeugung bzw exakte Abfolge der "Natures" ist nicht vollständig zu verstehen, daher kann es in Einzelfällen
	/// dennoch dazu kommen, dass GARRITIX-Values "verloren" gehen.
	/// </summary>
	public abstract class GarritixContainerBase
	{
		/// <summary>
		/// Liefert die Namen der GARRITIX-Properties, welche von dieser Proxry-Entität an der Schnittstelle verpackt werden müssen.
		/// Wichtig: Es muss bereitsa bei dieser Abfolge bereits die Reihenfolge eingehalten werden, welche sich aus den "Natures" ergibt!
		/// </summary>
		public abstract string[] Names();

		/// <summary>
		/// Beschreibt, wie eine GARRITIX-Property im ProxyObjektContainer zu verpacken ist
		/// </summary>
		internal abstract void AddGarritixProperty(string name, ParameterBag garritixProperties);

		/// <summary>
		/// Beschreibt, wie eine GARRITIX.Property im ParameterBag garritixProperties zu packen ist
		/// </summary>
		internal abstract void SetGarritixProperty(string name, ParameterBag garritixProperties);

        /// <summary>
        /// Every instance, including one built with the parameterless constructor, starts with an
        /// empty wrapper list.
        /// </summary>
        protected GarritixContainerBase()
        {
            WrapperList = new GarritixPropertyWrapperList();
        }

        protected GarritixContainerBase(ParameterBag garritixProperties, string className)
            : this()
        {
            this.ClassName = className;
            // Runs after ClassName is set but before the derived constructor body, so
            // AddGarritixProperty must not depend on state that the subclass sets up in its
            // constructor.
            CreateContainer(garritixProperties);
        }

        public GarritixPropertyWrapperList WrapperList { get; set; }

        public string ClassName { get; set; }

        /// <summary>
        /// Only names found in the bag are packed; any other name in the bag is never read.
        /// </summary>
        public void CreateContainer(ParameterBag garritixProperties)
        {
            try
            {
                Names().ForEach(name =>
                {
                    if (garritixProperties.ExistParameter(name))
                        AddGarritixProperty(name, garritixProperties);
                });

            }
            catch (Exception ex)
            {
                belnetor.Sage100.Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
           
        }

        /// <summary>
        /// Calls SetGarritixProperty for every name, including those never packed, and leaves it to the
        /// override to skip them.
        /// </summary>
        public void FillGarritixProperties(ParameterBag garritixProperties)
        {
            try
            {
                Names().ForEach(name =>
                {
                    SetGarritixProperty(name, garritixProperties);
                });
            }
            catch (Exception ex)
            {
                belnetor.Sage100.Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
            
        }
    }
}
