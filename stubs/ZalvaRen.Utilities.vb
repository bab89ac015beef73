' Stand-in for the maker's ZalvaRen.Utilities library, which no registry serves.
