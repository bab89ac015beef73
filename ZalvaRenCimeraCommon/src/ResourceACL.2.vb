Imports ZalvaRen.Common
