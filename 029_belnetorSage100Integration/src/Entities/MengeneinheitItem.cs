/*
 * Holds an ME value with a nullable weight-unit flag and a nullable Umrechungsfaktor.
 */
using System;
using belnetor.Shared.Data;

namespace belnetor.Sage100.Integration.Entities
{
    public class MengeneinheitItem
    {
        public String ME { get; set; }
        public bool? IstGewichtseinheit { get; set; }
        public Decimal? Umrechungsfaktor { get; set; }
    }
}
