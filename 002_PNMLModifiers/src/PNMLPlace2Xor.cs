using System;
using System.Drawing;

using PNML;
using PNML.Utilities;
using PNML.Collections;

using Convert = System.Convert;

namespace PNMLModifiers
{
    /// <summary>
    /// The modifier that turns selected places into selected Xor-transitions.
    /// </summary>
    public class PNMLPlace2Xor : PNMLModifier
    {
        public delegate PNMLDocument PNMLDocumentTransformer( PNMLDocument doc );

        /// <summary>
        /// The base constructor calls Initialize before a derived constructor body runs, so derived
        /// fields must be set up inside Initialize and not in constructors.
        /// </summary>
        public abstract class PNMLDocumentTransformed : PNMLDocument
        {
            protected abstract void Initialize();
            protected PNMLDocumentTransformed( PNMLDocument doc )
            {
                Initialize();
            }
        }

        public abstract class PNMLDocumentTransformedByElement : PNMLDocumentTransformed
        {
            protected abstract void AddForElement( PNMLNetElement elem, PNMLNet result );
            protected PNMLDocumentTransformedByElement( PNMLDocument doc )
                : base( doc )
            {
                // The whole source document is copied into this new document while it is being
                // constructed.
                this.AddForNet( doc, this );
            }
            protected void AddForNet( PNMLNet net, PNMLNet result )
            {
                // Nodes are visited before arcs, so when an arc is copied its end nodes already
                // have a mapping.
                foreach ( PNMLNetElement elem in net.NodesThenArcsWithVirtual )
                {
                    this.AddForElement( elem, result );
                }
            }
        }

        private class PNMLDocumentCopy : PNMLDocumentTransformedByElement
        {
            protected internal PNMLNetElementBijection m_old2new;

            public PNMLDocumentCopy( PNMLDocument doc )
                : base( doc )
            {
            }
            protected override void Initialize()
            {
                m_old2new = new PNMLNetElementBijection();
            }
            /// <summary>
            /// add a copy of an element the another (empty) document
            /// but check an existing bijection before adding a new key/value pair.
            /// </summary>
            /// <param name="elem">the element to be copied</param>
            /// <param name="result">the net receiving the copy</param>
            protected override void AddForElement( PNMLNetElement elem, PNMLNet result )
            {
                // This guard creates the map if it is still unset by the time an element is
                // copied.
                if ( this.m_old2new == null )
                {
                    this.m_old2new = new PNMLNetElementBijection();
                }
                // An element that already has a copy is skipped, so nothing is copied twice.
                if ( this.m_old2new.Domain.Contains( elem ) ) return;
                elem.CopyToUsing( result, this.m_old2new );
                // When CopyToUsing adds no mapping, the element has no copy, so its page content
                // is not descended into.
                if ( !this.m_old2new.Domain.Contains( elem ) ) return;
                if ( elem is PNMLPage && this.m_old2new.Of( elem ) is PNMLPage )
                {
                    // A page's inner net is copied into the net of the page's copy, so nested
                    // pages are copied recursively.
                    AddForNet( ( ( PNMLPage ) elem ).net, ( ( PNMLPage ) this.m_old2new.Of( elem ) ).net );
                }
            }
        }

        private class PNMLDocumentPlaceToXor : PNMLDocumentCopy
        {
            /// <summary>
            /// Maps each arc of a converted place to the free place created for it, so the copied
            /// arc can be sent to that place.
            /// </summary>
            PNMLNetElementBijection _arc2place;

            public PNMLDocumentPlaceToXor( PNMLDocument doc )
                : base( doc )
            {

            }
            /// <summary>
            /// Erstatter de umiddelbart foran toggledplace forekommende arcs med 
            /// transition  som er toggled xor, og som deler samme position som tidi-
            /// ere. Opretter dernæst frie pladser på samme position som oprindelges
            /// pladser, og tegner arcs til disse fra de oprettede toggled xor-transitions.
            /// 
            /// Lader alle andre objekter uberørt.
            /// </summary>
            protected override void Initialize()
            {
                base.Initialize();
                this._arc2place = new PNMLNetElementBijection();
            }
            /// <summary>
            /// add new structure to the given element 
            /// </summary>
            /// <param name="elem">element to be added</param>
            /// <param name="result">structure potentially added to</param>
            protected override void AddForElement( PNMLNetElement elem, PNMLNet result )
            {
                if ( elem is PNMLPlace )
                {
                    PNMLPlace plc = ( PNMLPlace ) elem;
                    // Only places with two or more input arcs or two or more output arcs become
                    // xor transitions; all other places are copied unchanged.
                    if ( !plc.InputArcsWithVirtual.IsEmpty() && !plc.InputArcsWithVirtual.IsSingleton()
                        || !plc.OutputArcsWithVirtual.IsEmpty() && !plc.OutputArcsWithVirtual.IsSingleton() )
                    {
                        PNMLTransition trans = new PNMLTransition( true, plc.Center, PNMLNode.DefaultSize, result );
                        // The place is mapped to the new transition so that arcs and references
                        // seen later can find it.
                        this.m_old2new.SetOf( elem, trans );
                        trans.Name = plc.Name;
                        trans.Description = plc.Description;
                        foreach ( PNMLArc arc in plc.ConnectingArcsWithVirtual )
                        {
                            Point adjPoint;
                            if ( arc.sourceNode == plc )
                                adjPoint = new Point( Convert.ToInt32( ( plc.cX + arc.SourceAdjacentPoint.X ) / 2 ),
                                    Convert.ToInt32( ( plc.cY + arc.SourceAdjacentPoint.Y ) / 2 ) );
                            else
                                adjPoint = new Point( Convert.ToInt32( ( plc.cX + arc.TargetAdjacentPoint.X ) / 2 ),
                                    Convert.ToInt32( ( plc.cY + arc.TargetAdjacentPoint.Y ) / 2 ) );

                            PNMLPlace freePlace = new PNMLPlace( plc.IsStore, plc.IsCaseSensitive,
                                adjPoint, plc.Dimension, result );

                            PNMLTransPlaceArc newArc;

                            // The new arc takes the opposite type to the original and keeps the
                            // same token counts.
                            newArc = new PNMLTransPlaceArc( PNMLTransPlaceArc.OppositeFullType( arc.FullType ), trans,
                                freePlace );

                            newArc.SetNrTokensConsumed( arc.NrTokensConsumed );
                            newArc.SetNrTokensProduced( arc.NrTokensProduced );
                            this._arc2place.SetOf( arc, freePlace );
                        }
                        // Return here so the converted place itself is not copied.
                        return;
                    }
                }
                else if ( elem is PNMLTransPlaceArc )
                {
                    PNMLTransPlaceArc tarc = ( PNMLTransPlaceArc ) elem;

                    if ( this.m_old2new.Domain.Contains( tarc.placeNode )
                        && this.m_old2new.Of( tarc.placeNode ) is PNMLTransition )
                        // add a copy of the transition that connects to plc
                    {
                        PNMLTransition transOther = ( PNMLTransition ) this.m_old2new.Of( tarc.placeNode );
                        // The mapping is pointed at the free place for just this one copy and then
                        // restored to the transition, so later elements still see the transition.
                        this.m_old2new.SetOf( tarc.placeNode, this._arc2place.Of( tarc ) );
                        base.AddForElement( tarc, result );
                        this.m_old2new.SetOf( tarc.placeNode, transOther );
                        return;
                    }
                }
                else if ( elem is PNMLReferencePlace )
                {
                    PNMLReferencePlace plc = ( PNMLReferencePlace ) elem;

                    if ( this.m_old2new.Domain.Contains( plc.Ref ) &&
                        this.m_old2new.Of( plc.Ref ) is PNMLTransition )
                        // add a copy of the transition that connects to plc
                    {
                        PNMLTransition transOther = ( PNMLTransition ) this.m_old2new.Of( plc.Ref );
                        // A reference to a converted place is copied the same way, using the free
                        // place made for its arc.
                        this.m_old2new.SetOf( plc.Ref, this._arc2place.Of( plc.Arc ) );
                        base.AddForElement( plc, result );
                        this.m_old2new.SetOf( plc.Ref, transOther );
                        return;
                    }
                }
                base.AddForElement( elem, result );
            }
        }

        /// <summary>
        /// PNMLPlace2Xor modifier converts places to 
        /// XOr-transitions.
        /// </summary>
        public PNMLPlace2Xor () { }

        /// <summary>
        /// Applies always reports true, without looking at the selection.
        /// </summary>
        public override bool Applies( IPNMLSelectionRO sel )
        {
            return true;
        }
        /// <summary>
        /// Apply the modifier to a net.
        /// </summary>
        /// <param name="sel">the selection context</param>
        public override void Apply( IPNMLSelection sel )
        {
            PNMLDocument doc = new PNMLDocumentPlaceToXor( ( ( PNMLObject ) sel.Net ).Document );
            
            sel.Clear();
            // The selection is filled and emptied again only so the change in the selection
            // reaches the upper level; nothing stays selected.
            sel.Add( doc.Nodes.One );
            sel.Clear();
            
            // needed to notify upper level, because of our circuitous building
            // of a document from its net instead of from an empty document.
        }
    }
}
