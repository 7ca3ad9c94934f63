/*
 * Wraps one ClassificaBuilder and passes reset, single-row updates and full-list replacement on to
 * it. The builder is created again lazily whenever the public property has been set to null.
 * Because of this, every call other than reset always finds a builder to use.
 */
using LiveDataConnection.Models;
using System.Collections.Generic;

namespace LiveDataConnection
{
    public class ClassificheHandler
    {
        #region Public Properties

        public ClassificaBuilder? Classifica { get; set; }

        #endregion Public Properties

        #region Public Constructors

        public ClassificheHandler()
        {
            Classifica = new ClassificaBuilder();
        }

        #endregion Public Constructors

        #region Public Methods

        public void InizializzaClassifica()
        {
            if(Classifica == null)
            {
                Classifica = new ClassificaBuilder();
            }
        }

        /// <summary>
        /// Returns the live builder rather than a copy, so edits made through it change the
        /// handler's standings.
        /// </summary>
        public ClassificaBuilder GetClassifica()
        {
            if(Classifica == null)
            {
                Classifica = new ClassificaBuilder();
            }

            return Classifica;
        }

        /// <summary>
        /// Unlike the other methods it never creates a builder, because with none present there is
        /// nothing to clear.
        /// </summary>
        public void ResetClassifica()
        {
            if(Classifica != null)
            {
                Classifica.ResetClassifica();
            }
        }

        public void AggiornaRigaClassifica(RigaClassifica rigaClassifica)
        {
            if (Classifica == null)
            {
                Classifica = new ClassificaBuilder();
            }
            Classifica.AggiornaRigaClassifica(rigaClassifica);
        }
        public void SetClassifica(List<RigaClassifica> righeClassifica)
        {
            if (Classifica == null)
            {
                Classifica = new ClassificaBuilder();
            }
            Classifica.SetClassifica(righeClassifica);
        }

        #endregion Public Methods
    }
}
