namespace ProjectStorageAPI
{
    public static class PullVerbs
    {
        public const string No = "";
        public const string ReadOnly = "ReadOnly"; // без блокировки, читать всегда
        public const string Lock = "Lock"; // проверить блокировку - если проект свободен - заблокировать. Если проект уже заблокирован - отдать текущую ревизию
    }

    public static class PushVerbs
    {
        public const string No = "";
        public const string Unlock = "Unlock"; // разблокировать проект после закачки
        public const string ForceHead = "ForceHead"; // заменить последнюю ревизию проекта этой
        public const string ForceMerge = "ForceMerge"; // заменить последнюю ревизию проекта объединением баз
    }
}
